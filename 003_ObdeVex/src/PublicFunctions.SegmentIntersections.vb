' Geometry helpers for 2D work on AutoCAD polylines: finding the straight segment that contains a
' point so its direction or slope can be read, comparing two entities by their model-space
' draw-order sort handles, and collecting intersection points between segments. IntersectWith
' pairs every segment of one polyline with every segment of another and passes each pair to
' IntersectWith_seg1, which falls back on IsPointOnLine when the pair is near parallel.
' IntersectWith_seg1old, IntersectWith_seg (which uses CheckPointcrosstwoBoundingBox) and
' MyIntersectionCopy are separate segment tests, each with its own tolerances. Every intersection
' routine appends to a Point3dCollection owned by the caller, so results build up across calls.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.Math
Imports Autodesk.AutoCAD.Runtime

Partial Public Module PublicFunctions

    ''' <summary>
    ''' Walks the straight chords between consecutive vertices, ignoring bulges. It returns the unit
    ''' direction of the first chord whose closest point, without extension, equals pt within the
    ''' global tolerance, so a point on a shared vertex gets the earlier segment. The loop stops at
    ''' NumberOfVertices - 2, so the closing segment of a closed polyline is never searched. When
    ''' nothing matches, Return Nothing gives the default Vector3d, which is a zero vector. Example:
    ''' for vertices (0,0),(10,0),(10,5) and pt (10,2), the first chord's closest point is (10,0),
    ''' so the second chord matches and yields (0,1,0).
    ''' </summary>
    Function GetLineDirectionAt(acPline As Polyline, pt As Point3d) As Vector3d
        For i As Integer = 0 To acPline.NumberOfVertices - 2 Step 1
            ' The Line exists only for GetClosestPointTo and is never added to a database; Using
            ' disposes it on every pass, including the early Return.
            Using ln As Line = New Line(acPline.GetPoint3dAt(i), acPline.GetPoint3dAt(i + 1))
            Dim closestPt As Point3d = ln.GetClosestPointTo(pt, False)
            If closestPt.IsEqualTo(pt) Then
                Return ln.StartPoint.GetVectorTo(ln.EndPoint).GetNormal
            End If
            End Using
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the model-space DrawOrderTable and compares the numeric values of the two entities'
    ''' sort handles. It returns False only when LineObjectId's value is the smaller one, so equal
    ''' values give True. The transaction must still be active, because all three objects are opened
    ''' through it, for read only, and nothing is modified. Example: sort handle values 42 and 48
    ''' give 42 &lt; 48, hence False; passing the two ids the other way round gives True.
    ''' </summary>
    Function IsThisTheLastLineDrawn(acDocument As Document, acTrans As OpenCloseTransaction, LineObjectId As ObjectId, CompareWithLineId As ObjectId) As Boolean
        Dim isLastLine As Boolean = False

        Dim acBlkTbl As BlockTable
        acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId,
                                          OpenMode.ForRead)

        Dim acBlkTblRec As BlockTableRecord '			Opens the model space block for read
        acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                          OpenMode.ForRead)

        Dim _draworder As DrawOrderTable = acTrans.GetObject(acBlkTblRec.DrawOrderTableId, OpenMode.ForRead)

        Dim _handle1 As Long = _draworder.GetSortHandle(LineObjectId).Value
        Dim _handle2 As Long = _draworder.GetSortHandle(CompareWithLineId).Value

        If _handle1 < _handle2 Then
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Uses the same chord search as GetLineDirectionAt and returns True when the matching chord is
    ''' parallel to neither the X axis nor the Y axis. IsParallelTo also accepts opposite
    ''' directions, so a chord that runs right to left or downward still counts as not inclined.
    ''' Example: (0,0)-(3,4) has direction (0.6,0.8) and gives True; (5,0)-(0,0) has direction
    ''' (-1,0) and gives False. If pt lies on no chord, Return Nothing in a Boolean function yields
    ''' False.
    ''' </summary>
    Function isLineInclinedAt(acPline As Polyline, pt As Point3d) As Boolean
        For i As Integer = 0 To acPline.NumberOfVertices - 2 Step 1
            Using ln As Line = New Line(acPline.GetPoint3dAt(i), acPline.GetPoint3dAt(i + 1))
            Dim closestPt As Point3d = ln.GetClosestPointTo(pt, False)
            If closestPt.IsEqualTo(pt) Then
                Dim vec As Vector3d = ln.StartPoint.GetVectorTo(ln.EndPoint).GetNormal

                If (vec.IsParallelTo(Vector3d.XAxis) = False) And (vec.IsParallelTo(Vector3d.YAxis) = False) Then
                    Return True
                Else
                    Return False

                End If
            End If
            End Using
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Tests every segment of oPolyLine1 against every segment of oPolyLine2, so a polyline with 3
    ''' vertices against one with 4 vertices makes 2 × 3 = 6 calls. Only the straight chords between
    ''' vertices are used; bulges and the closing segment of a closed polyline are not considered.
    ''' Points are appended in loop order and duplicates are not removed, so a crossing exactly at a
    ''' shared vertex can be reported by both adjacent segments. oPointColl must already exist
    ''' before the call.
    ''' </summary>
    Public Sub IntersectWith(oPolyLine1 As Polyline,
                           oPolyLine2 As Polyline,
                           ByRef oPointColl As Point3dCollection)

        ' ------------------------------------------------------------------------------
        ' check intersection point Between two polylines 
        ' parameter
        '       oPolyLine1, oPolyLine2     : polyline for check
        '       oPointColl                 : point collection of intersection point 
        ' ------------------------------------------------------------------------------

        ' check intersection between all segment

        For ii As Integer = 0 To oPolyLine1.NumberOfVertices - 2 Step 1
            ' start and end point of segment 1
            Dim pt1 = oPolyLine1.GetPoint3dAt(ii)
            Dim pt2 = oPolyLine1.GetPoint3dAt(ii + 1)
            For jj As Integer = 0 To oPolyLine2.NumberOfVertices - 2 Step 1
                'For Each start& end point of Segment 2
                Dim point1 = oPolyLine2.GetPoint3dAt(jj)
                Dim point2 = oPolyLine2.GetPoint3dAt(jj + 1)

                ' The Boolean result is discarded; a pair that intersects shows up only as a point
                ' added to oPointColl.
                Call IntersectWith_seg1(pt1, pt2, point1, point2, oPointColl)


            Next
        Next


    End Sub
    ''' <summary>
    ''' Checks only X: IntPt.X must fall inside segment A's X range and inside segment B's X range,
    ''' each widened by mDis on both sides. The four branches cover the four endpoint orderings, and
    ''' Y is never checked. Example: with a1.X = 0, a2.X = 10, b1.X = 12, b2.X = 5 and IntPt.X = 7,
    ''' the first branch passes, since -0.1 ≤ 7 ≤ 10.1 and 4.9 ≤ 7 ≤ 12.1.
    ''' </summary>
    Private Function CheckPointcrosstwoBoundingBox(ByVal a1 As Point3d, ByVal a2 As Point3d, _
                                                  ByVal b1 As Point3d, ByVal b2 As Point3d, ByVal IntPt As Point3d) As Boolean
        ' The widening also lets a vertical segment, whose X range has zero width, accept a point
        ' whose X has drifted by up to 0.1 drawing units.
        Dim mDis As Double = 0.1
        ' logiquement la définition des bounding box des segments devrait suffire 
        ' mais  compte tenu des arrondis certaines coordonnées se décalent  

        ' check if intersection point is between 2 line
        If a1.X - mDis <= IntPt.X AndAlso IntPt.X <= a2.X + mDis _
                AndAlso b2.X - mDis <= IntPt.X AndAlso IntPt.X <= b1.X + mDis Then
            Return True
        End If

        If a1.X - mDis <= IntPt.X AndAlso IntPt.X <= a2.X + mDis _
                AndAlso b1.X - mDis <= IntPt.X AndAlso IntPt.X <= b2.X + mDis Then
            Return True
        End If

        If a2.X - mDis <= IntPt.X AndAlso IntPt.X <= a1.X + mDis _
               AndAlso b2.X - mDis <= IntPt.X AndAlso IntPt.X <= b1.X + mDis Then
            Return True
        End If

        If a2.X - mDis <= IntPt.X AndAlso IntPt.X <= a1.X + mDis _
                AndAlso b1.X - mDis <= IntPt.X AndAlso IntPt.X <= b2.X + mDis Then
            Return True
        End If

        '  ==> Added a deplacement mDis near boundingbox in cases of bad precision due to calculation

        Return False
    End Function
    ''' <summary>
    ''' Requires the two segments' axis-aligned bounding boxes to overlap, then finds where the
    ''' infinite lines through them meet. The point is accepted if it lies within 0.01 of an
    ''' endpoint or passes one of eight rounded range checks. At most one point is added, and the
    ''' function returns True at the first check that accepts. Near-parallel segments, collinear
    ''' overlapping ones included, return False and add nothing.
    ''' </summary>
    Public Function IntersectWith_seg1old(ByVal A1 As Point3d, ByVal A2 As Point3d, _
                                    ByVal B1 As Point3d, ByVal B2 As Point3d, _
                                    ByRef oPointColl As Point3dCollection) As Boolean

        ' checker intersection between 2 segment
        ' A1 : start point of segment 1
        ' A2 : end point of segment 1
        ' B1 : start point of segment 2
        ' B2 : end point of segment 2


        Dim maxA As Double, minA As Double
        If A1.X > A2.X Then
            maxA = A1.X
        Else
            maxA = A2.X
        End If

        Dim maxB As Double, minB As Double
        If B1.X > B2.X Then
            maxB = B1.X
        Else
            maxB = B2.X
        End If

        Dim maxAa As Double, maxBa As Double, minBa As Double, maxAb As Double, minBb As Double, maxAc As Double, minBc As Double
        ' maxAc and minBc are the X extent of the overlap of the two boxes (the smaller of the
        ' maxima and the larger of the minima); maxAb and minAa below are the same for Y.
        If maxA < maxB Then
            maxAc = maxA
        Else
            maxAc = maxB
        End If
        '-----------------------------------------------------------------
        If A1.X < A2.X Then
            minA = A1.X
        Else
            minA = A2.X
        End If

        If B1.X < B2.X Then
            minB = B1.X
        Else
            minB = B2.X
        End If

        If minA > minB Then
            minBc = minA
        Else
            minBc = minB
        End If
        '-----------------------------------------------------------------

        If A1.Y > A2.Y Then
            maxAa = A1.Y
        Else
            maxAa = A2.Y
        End If

        If B1.Y > B2.Y Then
            maxBa = B1.Y
        Else
            maxBa = B2.Y
        End If

        If maxAa < maxBa Then
            maxAb = maxAa
        Else
            maxAb = maxBa
        End If
        '-----------------------------------------------------------------

        If A1.Y < A2.Y Then
            minBa = A1.Y
        Else
            minBa = A2.Y
        End If

        If B1.Y < B2.Y Then
            minBb = B1.Y
        Else
            minBb = B2.Y
        End If

        Dim minAa As Double
        If minBa > minBb Then
            minAa = minBa
        Else
            minAa = minBb
        End If


        ' The boxes overlap when the overlap range is non-empty on both axes, compared after
        ' rounding to 4 decimals. Example: A (0,0)-(10,10) and B (0,10)-(10,0) give an X overlap
        ' of 0..10 and a Y overlap of 0..10, so the intersection is computed.
        If Math.Round(maxAc, 4) >= Math.Round(minBc, 4) AndAlso Math.Round(maxAb, 4) >= Math.Round(minAa, 4) Then
            ' Bounding boxes overlap
            Dim intX As Double = ((A1.X * A2.Y - A1.Y * A2.X) * (B1.X - B2.X) - _
                                  (B1.X * B2.Y - B2.X * B1.Y) * (A1.X - A2.X))
            ' intX and intY are the numerators, and intI the denominator, of the two-line
            ' intersection formula built from the 2×2 determinant of each segment's endpoints. In
            ' the example above, the determinant for A is 0 and for B is -100, so intX = intY =
            ' -1000 and intI = -200, giving (5,5).
            Dim intY As Double = ((A1.X * A2.Y - A1.Y * A2.X) * (B1.Y - B2.Y) - _
                                  (B1.X * B2.Y - B2.X * B1.Y) * (A1.Y - A2.Y))
            Dim intI As Double = (A1.X - A2.X) * (B1.Y - B2.Y) - (B1.X - B2.X) * (A1.Y - A2.Y)
            ' Compute intersection
            If Math.Abs(intI) < 0.0001 Then Return False

            ' parallel lines

            intX = intX / intI
            ' intI, tested against 0.0001 above, equals the product of the two segment lengths
            ' times the sine of the angle between them, so that cutoff depends on length as well
            ' as angle.
            intY = intY / intI
            ' check if this point is on the 2 segments
            ' using bounding box for 4 points
            If Math.Abs(intX - A1.X) <= 0.01 Then
                ' Together with the X test above, this accepts a point within 0.01 of A1 on both
                ' axes. The four endpoint checks run before the range checks, so segments that
                ' touch are accepted even when the computed point falls just outside a rounded
                ' range.
                If Math.Abs(intY - A1.Y) <= 0.01 Then
                    ' if it is, it is an intersection point 
                    oPointColl.Add(New Point3d(intX, intY, 0))
                    Return True
                End If
            End If
            If Math.Abs(intX - A2.X) <= 0.01 Then
                If Math.Abs(intY - A2.Y) <= 0.01 Then
                    oPointColl.Add(New Point3d(intX, intY, 0))
                    Return True
                End If
            End If
            If Math.Abs(intX - B1.X) <= 0.01 Then
                If Math.Abs(intY - B1.Y) <= 0.01 Then
                    oPointColl.Add(New Point3d(intX, intY, 0))
                    Return True
                End If
            End If
            If Math.Abs(intX - B2.X) <= 0.01 Then
                If Math.Abs(intY - B2.Y) <= 0.01 Then
                    oPointColl.Add(New Point3d(intX, intY, 0))
                    Return True
                End If

            End If




            ' The eight blocks that follow compare coordinates rounded to 2 decimals. The first
            ' four require intX between A1.X and A2.X with A1.X on the left, and the last four
            ' with A2.X on the left; within each group, each block fixes one X order and one Y
            ' order for B. A's Y range is never tested here. Example: for (5,5) with A
            ' (0,0)-(10,10) and B (0,10)-(10,0), this block fails because B1.Y = 10 > 5, and the
            ' next block accepts the point.
            If Math.Round(A1.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(A2.X, 2) Then
                If Math.Round(B1.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(B1.Y, 2) <= Math.Round(intY, 2) Then
                    If Math.Round(intX, 2) <= Math.Round(B2.X, 2) AndAlso Math.Round(intY, 2) <= Math.Round(B2.Y, 2) Then
                        oPointColl.Add(New Point3d(intX, intY, 0))
                        Return True
                    End If
                End If
            End If

            If Math.Round(A1.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(A2.X, 2) Then
                If Math.Round(B1.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(B2.X, 2) Then
                    If Math.Round(B2.Y, 2) <= Math.Round(intY, 2) AndAlso Math.Round(intY, 2) <= Math.Round(B1.Y, 2) Then
                        oPointColl.Add(New Point3d(intX, intY, 0))
                        Return True
                    End If
                End If
            End If

            If Math.Round(A1.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(A2.X, 2) Then
                If Math.Round(B2.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intY, 2) <= Math.Round(B2.Y, 2) Then
                    If Math.Round(intX, 2) <= Math.Round(B1.X, 2) AndAlso Math.Round(B1.Y, 2) <= Math.Round(intY, 2) Then
                        oPointColl.Add(New Point3d(intX, intY, 0))
                        Return True
                    End If
                End If
            End If

            If Math.Round(A1.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(A2.X, 2) Then
                If Math.Round(B2.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(B2.Y, 2) <= Math.Round(intY, 2) Then
                    If Math.Round(intX, 2) <= Math.Round(B1.X, 2) AndAlso Math.Round(intY, 2) <= Math.Round(B1.Y, 2) Then
                        oPointColl.Add(New Point3d(intX, intY, 0))
                        Return True
                    End If
                End If
            End If
            If Math.Round(A2.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(A1.X, 2) Then
                If Math.Round(B1.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(B2.X, 2) Then
                    If Math.Round(B2.Y, 2) <= Math.Round(intY, 2) AndAlso Math.Round(intY, 2) <= Math.Round(B1.Y, 2) Then
                        oPointColl.Add(New Point3d(intX, intY, 0))
                        Return True
                    End If
                End If
            End If
            If Math.Round(A2.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(A1.X, 2) Then
                If Math.Round(B1.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(B2.X, 2) Then
                    If Math.Round(B1.Y, 2) <= Math.Round(intY, 2) AndAlso Math.Round(intY, 2) <= Math.Round(B2.Y, 2) Then
                        oPointColl.Add(New Point3d(intX, intY, 0))
                        Return True
                    End If
                End If
            End If
            If Math.Round(A2.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(A1.X, 2) Then
                If Math.Round(B2.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(B1.X, 2) Then
                    If Math.Round(B2.Y, 2) <= Math.Round(intY, 2) AndAlso Math.Round(intY, 2) <= Math.Round(B1.Y, 2) Then
                        oPointColl.Add(New Point3d(intX, intY, 0))
                        Return True
                    End If
                End If
            End If
            If Math.Round(A2.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(A1.X, 2) Then
                If Math.Round(B2.X, 2) <= Math.Round(intX, 2) AndAlso Math.Round(intX, 2) <= Math.Round(B1.X, 2) Then
                    If Math.Round(B1.Y, 2) <= Math.Round(intY, 2) AndAlso Math.Round(intY, 2) <= Math.Round(B2.Y, 2) Then
                        oPointColl.Add(New Point3d(intX, intY, 0))
                        Return True
                    End If
                End If
            End If

        End If
        ' Reached when the boxes do not overlap or when no endpoint or range check accepts the
        ' computed point; nothing is added.
        Return False
    End Function

    ''' <summary>
    ''' The first term is the cross product of the segment direction with the offset from lineStart
    ''' to point. It equals the point's distance from the line times the segment length, so the
    ''' collinearity cutoff gets stricter as the segment gets longer. The box test then keeps the
    ''' point within the segment's extent plus tolerance. Example: for segment (0,0)-(10,0),
    ''' tolerance 0.00001 and point (4, 0.0000005), the cross product is 0.000005, below the
    ''' tolerance, and both coordinates are in range, so the result is True.
    ''' </summary>
    Private Function IsPointOnLine(ByVal point As Point3d, ByVal lineStart As Point3d, ByVal lineEnd As Point3d, ByVal tolerance As Double) As Boolean
        Dim xMin As Double = Math.Min(lineStart.X, lineEnd.X)
        Dim xMax As Double = Math.Max(lineStart.X, lineEnd.X)
        Dim yMin As Double = Math.Min(lineStart.Y, lineEnd.Y)
        Dim yMax As Double = Math.Max(lineStart.Y, lineEnd.Y)

        Return Math.Abs((lineEnd.X - lineStart.X) * (point.Y - lineStart.Y) - (lineEnd.Y - lineStart.Y) * (point.X - lineStart.X)) < tolerance AndAlso point.X >= xMin - tolerance AndAlso point.X <= xMax + tolerance AndAlso point.Y >= yMin - tolerance AndAlso point.Y <= yMax + tolerance

    End Function

    ''' <summary>
    ''' Solves line1Start + t·dir1 = line2Start + u·dir2, where t runs along segment 1 and u along
    ''' segment 2, and accepts the point when both lie in [0,1] widened by tolerance. For
    ''' near-parallel pairs it instead reports the first endpoint that lies on the other segment,
    ''' checked in the order line1Start, line1End, line2Start, line2End, so an overlapping collinear
    ''' pair yields one point. Example: for (0,0)-(4,0) against (2,-1)-(2,3), dir1 = (4,0), dir2 =
    ''' (0,4), denominator = 16, t = 8/16 = 0.5 and u = 4/16 = 0.25, so (2,0,0) is added.
    ''' </summary>
    Public Function IntersectWith_seg1(ByVal line1Start As Point3d, ByVal line1End As Point3d, _
                                    ByVal line2Start As Point3d, ByVal line2End As Point3d, _
                                    ByRef oPointColl As Point3dCollection) As Boolean

        ' checker intersection between 2 segment
        ' line1Start : start point of segment 1
        ' line1End : end point of segment 1
        ' line2Start : start point of segment 2
        ' line2End : end point of segment 2

        Dim tolerance As Double = 0.00001

        ' Calculer les vecteurs de direction des segments
        Dim dirX1 As Double = line1End.X - line1Start.X
        Dim dirY1 As Double = line1End.Y - line1Start.Y
        Dim dirX2 As Double = line2End.X - line2Start.X
        Dim dirY2 As Double = line2End.Y - line2Start.Y

        ' Calculer le déterminant pour vérifier si les segments sont parallèles
        Dim denominator As Double = dirX1 * dirY2 - dirY1 * dirX2

        ' Si le déterminant est très proche de zéro, les segments sont soit parallèles, soit colinéaires
        If Math.Abs(denominator) < tolerance Then


            'Pour identifier le cas spécifique où les deux segments sont presque similaires mais se touchent légèrement à leurs extrémités.
            If IsPointOnLine(line1Start, line2Start, line2End, tolerance) Then
                ' Points added in this branch keep the vertex's own Z, while a crossing found
                ' further down is created with Z = 0.
                oPointColl.Add(line1Start)
                Return True
            ElseIf IsPointOnLine(line1End, line2Start, line2End, tolerance) Then
                oPointColl.Add(line1End)
                Return True
            ElseIf IsPointOnLine(line2Start, line1Start, line1End, tolerance) Then
                oPointColl.Add(line2Start)
                Return True
            ElseIf IsPointOnLine(line2End, line1Start, line1End, tolerance) Then
                oPointColl.Add(line2End)
                Return True
            Else
                ' Parallel segments with no endpoint on the other segment end here, and no point
                ' is added.
                Return False

            End If


        End If

        ' Calculer les coefficients pour les paramètres t et u
        Dim t As Double = ((line2Start.X - line1Start.X) * dirY2 - (line2Start.Y - line1Start.Y) * dirX2) / denominator
        ' t and u are the cross products of the start-to-start offset with dir2 and with dir1,
        ' each divided by denominator, which equals the product of the segment lengths times the
        ' sine of the angle between them.
        Dim u As Double = ((line2Start.X - line1Start.X) * dirY1 - (line2Start.Y - line1Start.Y) * dirX1) / denominator

        ' Vérifier si les paramètres t et u sont dans l'intervalle [0, 1] (segments non prolongés)
        If t < -tolerance OrElse t > 1 + tolerance OrElse u < -tolerance OrElse u > 1 + tolerance Then
            Return False ' Les segments ne se croisent pas
        End If

        ' Calculer les coordonnées du point d'intersection
        Dim intersectionX As Double = line1Start.X + t * dirX1
        Dim intersectionY As Double = line1Start.Y + t * dirY1

        ' Vérification de l'intersection
        Dim withinBounds1 As Boolean = (intersectionX >= Math.Min(line1Start.X, line1End.X) - tolerance AndAlso intersectionX <= Math.Max(line1Start.X, line1End.X) + tolerance AndAlso
                                        intersectionY >= Math.Min(line1Start.Y, line1End.Y) - tolerance AndAlso intersectionY <= Math.Max(line1Start.Y, line1End.Y) + tolerance AndAlso
                                        intersectionX >= Math.Min(line2Start.X, line2End.X) - tolerance AndAlso intersectionX <= Math.Max(line2Start.X, line2End.X) + tolerance AndAlso
                                        intersectionY >= Math.Min(line2Start.Y, line2End.Y) - tolerance AndAlso intersectionY <= Math.Max(line2Start.Y, line2End.Y) + tolerance)


        ' The box check repeats the extent test in drawing units, with the same tolerance, on both
        ' segments; the point is added with Z = 0, and any Z on the inputs is dropped.
        If withinBounds1 Then
            oPointColl.Add(New Point3d(intersectionX, intersectionY, 0))
            Return True
        End If
        Return False


    End Function

    ''' <summary>
    ''' Uses the same parametric solution as IntersectWith_seg1, with u as the parameter along
    ''' segment 2 and v along segment 1. It treats only an exactly zero determinant as parallel and
    ''' accepts parameters from 0 up to 1.5. The point is built from v on segment 1 and must then
    ''' pass CheckPointcrosstwoBoundingBox, which looks only at X, within 0.1. Example: (0,0)-(4,0)
    ''' against (2,-1)-(2,3) gives u = 0.25 and v = 0.5, so the point is (2,0,0).
    ''' </summary>
    Public Function IntersectWith_seg(ByVal oPolyLine1StPt As Point3d, ByVal oPolyLine1EndPt As Point3d, _
                                    ByVal oPolyLine2StPt As Point3d, ByVal oPolyLine2EndPt As Point3d, _
                                    ByRef oPointColl As Point3dCollection) As Boolean

        ' checker intersection between 2 segment
        ' oPolyLine1StPt : start point of segment 1
        ' oPolyLine1EndPt : end point of segment 1
        ' oPolyLine2StPt : start point of segment 2
        ' oPolyLine2EndPt : end point of segment 2


        Try

            Dim x1 As Double = oPolyLine1StPt.X
            Dim y1 As Double = oPolyLine1StPt.Y
            Dim x2 As Double = oPolyLine1EndPt.X
            Dim y2 As Double = oPolyLine1EndPt.Y

            Dim Dx1 As Double = x2 - x1
            Dim Dy1 As Double = y2 - y1

            Dim x3 As Double = oPolyLine2StPt.X
            Dim y3 As Double = oPolyLine2StPt.Y
            Dim x4 As Double = oPolyLine2EndPt.X
            Dim y4 As Double = oPolyLine2EndPt.Y
            Dim Dx2 As Double = x4 - x3
            Dim Dy2 As Double = y4 - y3

            ' The comparison with zero is exact, so nearly parallel segments carry on and are
            ' judged only by the parameter range and the X box check below.
            If (Dx2 * Dy1 - Dy2 * Dx1) = 0 Then
                ' If the segments are parallel, there is no intersection point
                Return False
            End If

            ' Calculate the intersection point parameters (t and u)
            Dim t As Double = ((x2 - x1) * (y3 - y1) + (y2 - y1) * (x1 - x3)) / (Dx2 * Dy1 - Dy2 * Dx1)
            Dim u As Double = (Dx1 * (y3 - y1) + Dy1 * (x1 - x3)) / (Dx2 * Dy1 - Dy2 * Dx1)
            Dim v As Double = (Dx2 * (y1 - y3) + Dy2 * (x3 - x1)) / (Dy2 * Dx1 - Dx2 * Dy1)
            ' a wider range avoids errors on extended lines
            Dim isInRange As Boolean = (u >= 0 AndAlso u <= 1.5 AndAlso v >= 0 AndAlso v <= 1.5)


            ' A parameter between 1 and 1.5 lies beyond the segment end, by up to half the
            ' segment's length; such a point still has to pass the X-only box check, which allows
            ' 0.1 units.
            If isInRange Then
                ' Check intersec check the 2 condition about on the bounding box on 2 segment
                Dim IntPt = New Point3d((x1 + v * Dx1), (y1 + v * Dy1), 0)

                If (CheckPointcrosstwoBoundingBox(oPolyLine1StPt, oPolyLine1EndPt, oPolyLine2StPt, oPolyLine2EndPt, IntPt)) Then
                    ' if it is, it is an intersection point 
                    If Not oPointColl.Contains(IntPt) Then oPointColl.Add(IntPt)
                    ' True is returned even when the point was already in the collection and so
                    ' was not added again.
                    Return True
                End If

            End If

        Catch ex As Exception

        End Try

        ' Also reached after any exception inside the Try, which is caught and ignored, so a
        ' failure looks the same as no intersection.
        Return False

    End Function
    ''' <summary>
    ''' Pairs each vertex i of p1 with the next vertex, or with p1.EndPoint for the last vertex,
    ''' does the same for p2, and tests every pair of the resulting segments. When the two bounding
    ''' boxes overlap on both axes, it computes the two-line intersection with the same formula as
    ''' IntersectWith_seg1old. It then runs eight independent checks with tolerance 0.1, each adding
    ''' the point when it passes, so one pair can add the same point several times. It returns no
    ''' result and does not stop at the first match.
    ''' </summary>
    Public Sub MyIntersectionCopy(ByVal p1 As Polyline, ByVal p2 As Polyline, ByRef intptcol As Point3dCollection)

        Dim nbp1 As Integer = p1.NumberOfVertices   ' nb de sommets de p1
        Dim nbp2 As Integer = p2.NumberOfVertices   ' nb de sommets de p2

        ' pour tous les sommets de p1
        For i As Integer = 0 To nbp1 - 1
            ' coord du premier sommet de p1
            Dim a1 As Point3d = p1.GetPoint3dAt(i)
            Dim a2 As Point3d

            ' traite le cas du dernier point de p1
            If i = nbp1 - 1 Then
                ' coord du dernier point de p1
                a2 = p1.EndPoint
            Else
                ' point suivant de p1
                a2 = p1.GetPoint3dAt(i + 1)
            End If

            ' pour tous les sommets de p2
            For j As Integer = 0 To nbp2 - 1
                ' coord du premier sommet de p2
                Dim b1 As Point3d = p2.GetPoint3dAt(j)
                Dim b2 As Point3d

                ' traite le cas du dernier point de p2
                If j = nbp2 - 1 Then
                    ' coord du dernier point de p2
                    b2 = p2.EndPoint
                Else
                    ' point suivant de p2
                    b2 = p2.GetPoint3dAt(j + 1)
                End If

                ' Bounding box (boite englobante)
                Dim xmaxa As Double, xmina As Double, xmaxb As Double, xminb As Double, ymaxa As Double, yminb As Double, ymaxb As Double, yminc As Double
                '-----------------------------------------------------------------
                If a1.X > a2.X Then
                    xmaxa = a1.X
                Else
                    xmaxa = a2.X
                End If

                If b1.X > b2.X Then
                    xmaxb = b1.X
                Else
                    xmaxb = b2.X
                End If

                Dim xmaxe As Double, xmine As Double
                ' xmaxe/xmine and ymaxe/ymine are the overlap ranges of the two boxes on each
                ' axis: the smaller of the maxima and the larger of the minima.
                If xmaxa < xmaxb Then
                    xmaxe = xmaxa
                Else
                    xmaxe = xmaxb
                End If
                '-----------------------------------------------------------------
                If a1.X < a2.X Then
                    xmina = a1.X
                Else
                    xmina = a2.X
                End If

                If b1.X < b2.X Then
                    xminb = b1.X
                Else
                    xminb = b2.X
                End If

                If xmina > xminb Then
                    xmine = xmina
                Else
                    xmine = xminb
                End If
                '-----------------------------------------------------------------

                If a1.Y > a2.Y Then
                    ymaxa = a1.Y
                Else
                    ymaxa = a2.Y
                End If

                If b1.Y > b2.Y Then
                    ymaxb = b1.Y
                Else
                    ymaxb = b2.Y
                End If

                Dim ymaxe As Double, ymine As Double
                If ymaxa < ymaxb Then
                    ymaxe = ymaxa
                Else
                    ymaxe = ymaxb
                End If
                '-----------------------------------------------------------------

                If a1.Y < a2.Y Then
                    yminc = a1.Y
                Else
                    yminc = a2.Y
                End If

                If b1.Y < b2.Y Then
                    yminb = b1.Y
                Else
                    yminb = b2.Y
                End If

                If yminc > yminb Then
                    ymine = yminc
                Else
                    ymine = yminb
                End If

                ' Boites englobantes définies
                ' Recherche d'intersection
                If xmaxe >= xmine AndAlso ymaxe >= ymine Then
                    ' Overlap is tested exactly, with no rounding or tolerance, so boxes that meet
                    ' only at a shared coordinate still pass.
                    Dim intX As Double = ((a1.X * a2.Y - a1.Y * a2.X) * (b1.X - b2.X) - _
                                          (b1.X * b2.Y - b2.X * b1.Y) * (a1.X - a2.X))

                    Dim intY As Double = ((a1.X * a2.Y - a1.Y * a2.X) * (b1.Y - b2.Y) - _
                                          (b1.X * b2.Y - b2.X * b1.Y) * (a1.Y - a2.Y))

                    Dim intI As Double = (a1.X - a2.X) * (b1.Y - b2.Y) - (b1.X - b2.X) * (a1.Y - a2.Y)

                    ' Calcul d'intersection
                    intX = intX / intI
                    ' Example: for a1 (0,0), a2 (10,0), b1 (5,-5), b2 (5,5), the determinants are
                    ' 0 and 50 and intI = (-10)(-10) - 0 = 100, so intX = (0 - 50·(-10))/100 = 5
                    ' and intY = (0 - 50·0)/100 = 0.
                    intY = intY / intI

                    ' Vérifications si la petite erreur
                    Dim tolerance As Double = 0.1

                    ' tolerance is in drawing units, so points within 0.1 of a vertex or of the X
                    ' ranges are accepted.
                    If Abs(intX - b1.X) <= tolerance AndAlso Abs(intY - b1.Y) <= tolerance Then
                        ' ptintersec trouvé
                        intptcol.Add(New Point3d(intX, intY, 0))
                    End If

                    ' The four endpoint checks are separate If blocks, so a point near both b2 and
                    ' a1, as when the segments share a vertex, is added once by each block.
                    If Abs(intX - b2.X) <= tolerance AndAlso Abs(intY - b2.Y) <= tolerance Then
                        ' ptintersect trouvé
                        intptcol.Add(New Point3d(intX, intY, 0))
                    End If

                    If Abs(intX - a1.X) <= tolerance AndAlso Abs(intY - a1.Y) <= tolerance Then
                        ' 4e ptintersec trouvé
                        intptcol.Add(New Point3d(intX, intY, 0))
                    End If

                    If Abs(intX - a2.X) <= tolerance AndAlso Abs(intY - a2.Y) <= tolerance Then
                        ' 5e ptintersec trouvé
                        intptcol.Add(New Point3d(intX, intY, 0))
                    End If
                    '-----------------------------------------------------------------


                    ' Vérification si point intersection valable
                    If a1.X - intX <= tolerance AndAlso intX - a2.X <= tolerance AndAlso b2.X - intX <= tolerance AndAlso intX - b1.X <= tolerance Then
                        ' ptintersect trouvé, << PtInt
                        intptcol.Add(New Point3d(intX, intY, 0))
                    End If

                    ' These four range checks look only at X. In the example, intX = 5 lies
                    ' between a1.X = 0 and a2.X = 10, and b1.X = b2.X = 5, so both the check above
                    ' and this one pass, and (5,0,0) is added twice for that pair.
                    If a1.X - intX <= tolerance AndAlso intX - a2.X <= tolerance AndAlso b1.X - intX <= tolerance AndAlso intX - b2.X <= tolerance Then
                        ' ptintersect trouvé, << PtInt
                        intptcol.Add(New Point3d(intX, intY, 0))
                    End If

                    If a2.X - intX <= tolerance AndAlso intX - a1.X <= tolerance AndAlso b2.X - intX <= tolerance AndAlso intX - b1.X <= tolerance Then
                        ' ptintersect trouvé, << PtInt
                        If Abs(b1.X - b2.X) <= tolerance Then
                            ' A vertical segment of p2 is added once here and the remaining
                            ' checks for it are skipped.
                            intptcol.Add(New Point3d(intX, intY, 0))
                            Continue For
                        End If

                        intptcol.Add(New Point3d(intX, intY, 0))
                    End If

                    ' Mirrors the block above for the other X order of b1 and b2. When b1.X and
                    ' b2.X are within 0.1 of each other both orders hold, which is the case the
                    ' Continue For handles.
                    If a2.X - intX <= tolerance AndAlso intX - a1.X <= tolerance AndAlso b1.X - intX <= tolerance AndAlso intX - b2.X <= tolerance Then
                        ' ptintersect trouvé, << PtInt
                        If Abs(b1.X - b2.X) <= tolerance Then
                            intptcol.Add(New Point3d(intX, intY, 0))
                            Continue For
                        End If

                        intptcol.Add(New Point3d(intX, intY, 0))
                    End If
                    '-----------------------------------------------------------------
                End If
                '-----------------------------------------------------------------
            Next j
            '-----------------------------------------------------------------
        Next i

    End Sub

End Module
