' Reshapes connection polylines in place around a NewLocation point. UpdateConConnectedToOtherCon
' moves one end of a connection so that it stays on another connection polyline, kept a clearance
' away from that polyline's ends. RemoveSymbolOverlapping1 finds where a connection's segments
' cross a symbol's bounding box and takes a pivot point from that crossing. It tests the pivot
' with IsPivotPointLiesOnSymbol, then passes it to RerouteConnectionLine. RerouteConnectionLine
' cuts away the vertices on one side of the pivot and hands the rest to
' CreateConnection.RerouteConnection. The class members ConnectionClearance and Clearance set
' every offset used here.
Imports System.Math
Imports HyDrawCAD_InsertSymbol.InsertSymbol
Imports HyDrawCAD_JumpingReferance.JumpingReferance
Imports HyDrawCAD_ObjectsManager.ObjectsManager
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD2024_LicenseCheck

Partial Public Class Connections

#Region "Variables Declaration"

#End Region


    ''' <summary>
    ''' Returns True when ConLine has been reshaped so that its remaining vertex sits on
    ''' ConnectedTo, and PivotPoint then holds that vertex. It first tries each segment of
    ''' ConnectedTo that one of ConLine's ends already touches, and clamps NewLocation onto that
    ''' segment. If no clamped point lands on ConnectedTo, it projects onto ConnectedTo in several
    ''' directions instead. It returns False either when ConLine is not straight and aligned, with
    ''' PivotPoint restored, or on any exception.
    ''' </summary>
    Private Function UpdateConConnectedToOtherCon(ConLine As Polyline, ConnectedTo As Polyline, NewLocation As Point3d, ByRef PivotPoint As Point3d, ByVal isStartPoint As Boolean) As Boolean

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' CHECKS WHETHER FREE END OF CONNECTION NEED TO BE MOVED                        ''
        '' Arguments:                                                                   ''
        ''        Polyline     : ConLine                    : Connection                ''
        ''        Polyline     : ConnectedTo                : Connection Connected To   ''
        ''        Point3d      : NewLocation                : NewLocation               ''
        ''        Point3d      : PivotPoint                 : New Free End Point        ''
        ''        Boolean      : isStartPoint               : Start Point Is Free End   ''
        '' Return:          Boolean                                                     ''
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Try

            ' LineClearance is the margin kept at a segment's start point and LineClearance1 the
            ' margin at its end point. Both are reset for each segment and stay 0 unless that side
            ' of the segment touches an end of ConnectedTo.
            Dim LineClearance As Double = 0.0
            Dim LineClearance1 As Double = 0.0


            ' A 0.1 tolerance matches points and segment ends. The looser 0.5 tolerance is used
            ' only in the projection fallback, to decide whether a projected point has landed on
            ' an end of ConnectedTo.
            Dim PointTolerance As New Tolerance(0.1, 0.1)
            Dim PointTolerance1 As New Tolerance(0.5, 0.5)
            Dim ConStartPoint As Point3d = ConLine.GetPoint3dAt(0)
            Dim ConEndPoint As Point3d = ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 1)
            ' MovableEndPoint becomes whichever end of ConLine lies on the current segment. The
            ' clamped pivot keeps that end's X on vertical segments and its Y on all other
            ' segments.
            Dim MovableEndPoint As New Point3d()
            Dim bIsPointAtVertex As Boolean = False


            Dim ConnectedStartPoint As Point3d = ConnectedTo.GetPoint3dAt(0)
            Dim ConnectedEndPoint As Point3d = ConnectedTo.GetPoint3dAt(ConnectedTo.NumberOfVertices - 1)

            ' CHECK WHETHER FREE END POINT LIES ON SYMBOLS VERTEX
            Dim bPointLiesOnVertex As Boolean = IsPointAtVertex(ConnectedTo, ConStartPoint, ConEndPoint)
            ' Ensures the vertex-vicinity filter below runs at most once, on the first usable
            ' segment that has a segment following it.
            Dim bPointLiesOnVertexChecker As Boolean = False
            ' Keeps the caller's PivotPoint so it can be restored when the function returns False
            ' for a non-aligned ConLine.
            Dim PointPivotPoint As Point3d = PivotPoint

            'Get ConnectedTo Symbol's each line
            For i As Integer = 0 To ConnectedTo.NumberOfVertices - 2
                ' A temporary Line is built for each polyline segment so it can be measured and
                ' projected on by itself; it is disposed on every path out of the iteration.
                Dim ConnectedToline As New Line(ConnectedTo.GetPoint3dAt(i), ConnectedTo.GetPoint3dAt(i + 1))
                ' Segments of 0.1 or shorter are skipped, because a zero-length line gives no
                ' direction to clamp along.
                If ConnectedToline.Length <= 0.1 Then
                    ConnectedToline.Dispose()
                    Continue For
                End If


                'WHETHER PIVOT POINT LIES ON SYMBOL VERTEX
                If (bPointLiesOnVertex And Not bPointLiesOnVertexChecker) Then

                    ' Runs only when a segment from vertex i+1 to i+2 exists. If NewLocation is
                    ' not in that segment's vicinity, the current segment is skipped. Either way
                    ' the check is spent.
                    If Not ConnectedTo.NumberOfVertices - 1 < (i + 2) Then
                        bPointLiesOnVertexChecker = True
                        If Not PointLiesOnLineViscinity(ConnectedTo.GetPoint3dAt(i + 1), ConnectedTo.GetPoint3dAt(i + 2), NewLocation) Then
                            ConnectedToline.Dispose()
                            Continue For
                        End If

                    End If
                End If


                bIsPointAtVertex = False
                LineClearance = 0.0
                LineClearance1 = 0.0

                ' FIND CLOSEST LINE IN THE ConnectedTo SYMBOL TO THE NEW LOCATION
                If (ConnectedToline.StartPoint.IsEqualTo(ConnectedStartPoint, PointTolerance) Or _
                    ConnectedToline.EndPoint.IsEqualTo(ConnectedStartPoint, PointTolerance) Or _
                    ConnectedToline.StartPoint.IsEqualTo(ConnectedEndPoint, PointTolerance) Or _
                    ConnectedToline.EndPoint.IsEqualTo(ConnectedEndPoint, PointTolerance)) Then

                    ' A segment that starts at an end of ConnectedTo gets the clearance at its
                    ' start. It also gets the clearance at its other end when ConnectedTo's two
                    ' ends share an X or a Y within 0.1. The ElseIf branch mirrors this for a
                    ' segment that ends at an end of ConnectedTo.
                    If (ConnectedToline.StartPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance) Or ConnectedToline.StartPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance)) Then
                        LineClearance = ConnectionClearance

                        If Math.Abs(ConnectedTo.StartPoint.X - ConnectedTo.EndPoint.X) < 0.1 Or Math.Abs(ConnectedTo.StartPoint.Y - ConnectedTo.EndPoint.Y) < 0.1 Then
                            LineClearance1 = ConnectionClearance
                        End If
                    ElseIf (ConnectedToline.EndPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance) Or ConnectedToline.EndPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance)) Then
                        LineClearance1 = ConnectionClearance
                        If Math.Abs(ConnectedTo.StartPoint.X - ConnectedTo.EndPoint.X) < 0.1 Or Math.Abs(ConnectedTo.StartPoint.Y - ConnectedTo.EndPoint.Y) < 0.1 Then
                            LineClearance = ConnectionClearance
                        End If

                    End If
                End If

                ' The start of ConLine is tested first, so when both ends of ConLine lie on the
                ' segment, its start is the end that moves.
                If ConnectedToline.GetClosestPointTo(ConStartPoint, False).IsEqualTo(ConStartPoint, PointTolerance) Then
                    MovableEndPoint = ConStartPoint
                    bIsPointAtVertex = True
                ElseIf ConnectedToline.GetClosestPointTo(ConEndPoint, False).IsEqualTo(ConEndPoint, PointTolerance) Then
                    MovableEndPoint = ConEndPoint
                    bIsPointAtVertex = True
                End If


                If bIsPointAtVertex = True Then
                    ' A segment counts as vertical when its X values differ by less than 0.1. All
                    ' other segments, including slanted ones, take the X-based branch below.
                    If Math.Abs(ConnectedToline.StartPoint.X - ConnectedToline.EndPoint.X) < 0.1 Then
                        ' The two ranges cover a segment drawn upward and one drawn downward.
                        ' Example: for a segment from Y 0 to Y 10 with both clearances 0, a
                        ' NewLocation Y of 5 is inside the range, so the pivot keeps Y 5 at the
                        ' moving end's X.
                        If (NewLocation.Y >= ConnectedToline.StartPoint.Y + LineClearance And _
                            NewLocation.Y <= ConnectedToline.EndPoint.Y - LineClearance1) Or _
                       (NewLocation.Y <= ConnectedToline.StartPoint.Y - LineClearance And _
                            NewLocation.Y >= ConnectedToline.EndPoint.Y + LineClearance1) Then
                            PivotPoint = New Point3d(MovableEndPoint.X, NewLocation.Y, 0)

                        Else
                            ' Outside the range, NewLocation is clamped toward the nearer end of
                            ' the segment. Example: for a segment from Y 0 to Y 10 with
                            ' LineClearance1 0, a Y of 11 is nearer the end. Because 11 is greater
                            ' than 10 + 0, the pivot Y becomes 10.
                            If Math.Abs(ConnectedToline.StartPoint.Y - NewLocation.Y) < Math.Abs(ConnectedToline.EndPoint.Y - NewLocation.Y) Then
                                ' Differences of 0.01 or less, 0.001 in the ElseIf, count as
                                ' NewLocation sitting on the segment's end. That case falls
                                ' through to the final Else, which picks the side by comparing
                                ' NewLocation with the opposite end of the segment.
                                If NewLocation.Y > (ConnectedToline.StartPoint.Y - LineClearance) And Not (Math.Abs(NewLocation.Y - ConnectedToline.StartPoint.Y) <= 0.01) Then
                                    PivotPoint = New Point3d(MovableEndPoint.X, ConnectedToline.StartPoint.Y - LineClearance, 0)
                                ElseIf Not (Math.Abs(NewLocation.Y - ConnectedToline.StartPoint.Y) <= 0.001) And _
                                    NewLocation.Y < ConnectedToline.StartPoint.Y Then
                                    PivotPoint = New Point3d(MovableEndPoint.X, ConnectedToline.StartPoint.Y + LineClearance, 0)
                                Else
                                    If NewLocation.Y > ConnectedToline.EndPoint.Y Then
                                        PivotPoint = New Point3d(MovableEndPoint.X, ConnectedToline.StartPoint.Y - LineClearance, 0)
                                    Else
                                        PivotPoint = New Point3d(MovableEndPoint.X, ConnectedToline.StartPoint.Y + LineClearance, 0)
                                    End If
                                End If
                            Else
                                If NewLocation.Y > (ConnectedToline.EndPoint.Y + LineClearance1) And _
                                   Not (Math.Abs(NewLocation.Y - ConnectedToline.EndPoint.Y) <= 0.01) Then
                                    PivotPoint = New Point3d(MovableEndPoint.X, ConnectedToline.EndPoint.Y - LineClearance1, 0)
                                ElseIf NewLocation.Y < ConnectedToline.EndPoint.Y And _
                                   Not (Math.Abs(NewLocation.Y - ConnectedToline.EndPoint.Y) <= 0.01) Then
                                    PivotPoint = New Point3d(MovableEndPoint.X, ConnectedToline.EndPoint.Y + LineClearance1, 0)
                                Else
                                    If NewLocation.Y > ConnectedToline.StartPoint.Y Then
                                        PivotPoint = New Point3d(MovableEndPoint.X, ConnectedToline.EndPoint.Y - LineClearance1, 0)
                                    Else
                                        PivotPoint = New Point3d(MovableEndPoint.X, ConnectedToline.EndPoint.Y + LineClearance1, 0)
                                    End If

                                End If
                            End If
                        End If
                    Else

                        ' The same range test is used as for vertical segments, but on X. Each
                        ' bound is widened by the 0.1 point tolerance, so a NewLocation just past
                        ' a bound still keeps its own X.
                        If (NewLocation.X + PointTolerance.EqualPoint >= (ConnectedToline.StartPoint.X + LineClearance)) And _
                            (NewLocation.X - PointTolerance.EqualPoint <= (ConnectedToline.EndPoint.X - LineClearance1)) Or _
                            ((NewLocation.X - PointTolerance.EqualPoint <= (ConnectedToline.StartPoint.X - LineClearance)) And _
                             ((NewLocation.X + PointTolerance.EqualPoint) >= ConnectedToline.EndPoint.X + LineClearance1)) Then
                            PivotPoint = New Point3d(NewLocation.X, MovableEndPoint.Y, 0)
                        Else
                            ' Clamps X toward the nearer segment end, with the same three cases
                            ' used in the vertical branch: beyond the end, before it, or on it
                            ' within 0.01.
                            If Math.Abs(ConnectedToline.StartPoint.X - NewLocation.X) < Math.Abs(ConnectedToline.EndPoint.X - NewLocation.X) Then
                                If NewLocation.X > (ConnectedToline.StartPoint.X - LineClearance) And Not (Math.Abs(NewLocation.X - ConnectedToline.StartPoint.X) <= 0.01) Then
                                    PivotPoint = New Point3d(ConnectedToline.StartPoint.X - LineClearance, MovableEndPoint.Y, 0)
                                ElseIf NewLocation.X < ConnectedToline.StartPoint.X And Not (Math.Abs(NewLocation.X - ConnectedToline.StartPoint.X) <= 0.01) Then
                                    PivotPoint = New Point3d(ConnectedToline.StartPoint.X + LineClearance, MovableEndPoint.Y, 0)
                                Else
                                    If NewLocation.X > ConnectedToline.EndPoint.X Then
                                        PivotPoint = New Point3d(ConnectedToline.StartPoint.X - LineClearance, MovableEndPoint.Y, 0)
                                    Else
                                        PivotPoint = New Point3d(ConnectedToline.StartPoint.X + LineClearance, MovableEndPoint.Y, 0)
                                    End If
                                End If
                            Else

                                If NewLocation.X > (ConnectedToline.EndPoint.X + LineClearance1) And Not (Math.Abs(NewLocation.X - ConnectedToline.EndPoint.X) <= 0.01) Then
                                    PivotPoint = New Point3d(ConnectedToline.EndPoint.X - LineClearance1, MovableEndPoint.Y, 0)
                                ElseIf (NewLocation.X < ConnectedToline.EndPoint.X) _
                                    And Not (Math.Abs(NewLocation.X - ConnectedToline.EndPoint.X) <= 0.01) Then
                                    PivotPoint = New Point3d(ConnectedToline.EndPoint.X + LineClearance1, MovableEndPoint.Y, 0)
                                Else
                                    If NewLocation.X > ConnectedToline.StartPoint.X Then
                                        PivotPoint = New Point3d(ConnectedToline.EndPoint.X - LineClearance1, MovableEndPoint.Y, 0)
                                    Else
                                        PivotPoint = New Point3d(ConnectedToline.EndPoint.X + LineClearance1, MovableEndPoint.Y, 0)
                                    End If
                                End If
                            End If
                        End If
                    End If


                    ' stop when the new pivot point lies on the connection, otherwise keep searching
                    If ConnectedTo.GetClosestPointTo(PivotPoint, False) = PivotPoint Then
                        ' The clamped point is accepted only if it lies on ConnectedTo itself.
                        ' Otherwise the flag is cleared and the loop goes on to the next segment.
                        bIsPointAtVertex = True
                        ConnectedToline.Dispose()
                        Exit For
                    End If
                    bIsPointAtVertex = False
                End If
                ConnectedToline.Dispose()
            Next

            ' Accepting a pivot changes ConLine only when its start and end share an X or a Y
            ' within 0.01. Otherwise the caller's PivotPoint is put back and False tells the
            ' caller that nothing was moved.
            If bIsPointAtVertex Then

                If Math.Abs(ConLine.StartPoint.X - ConLine.EndPoint.X) < 0.01 Or Math.Abs(ConLine.StartPoint.Y - ConLine.EndPoint.Y) < 0.01 Then
                    ' Vertices are removed from the last index down to 1, so the remaining indices
                    ' stay valid and only vertex 0 is left to be moved.
                    For i As Integer = ConLine.NumberOfVertices - 1 To 1 Step -1
                        ConLine.RemoveVertexAt(i)
                    Next

                    ConLine.SetPointAt(0, New Point2d(PivotPoint.X, PivotPoint.Y))

                Else
                    PivotPoint = PointPivotPoint
                    Return False
                End If

            End If


            ' Runs when no segment produced an acceptable clamped point. ConLine is cut down to
            ' its first vertex, then a point on ConnectedTo is found by projection.
            If bIsPointAtVertex = False Then
                Dim NewPoint As Point3d = New Point3d
                Dim Direction As New Vector3d
                For i As Integer = ConLine.NumberOfVertices - 1 To 1 Step -1
                    ConLine.RemoveVertexAt(i)
                Next

                If isStartPoint Then

                    ' Projects onto ConnectedTo with extension allowed. A result within 0.5 of
                    ' either end of ConnectedTo is rejected, and the next direction is tried: away
                    ' from ConLine, then perpendicular, then the opposite perpendicular.
                    NewPoint = ConnectedTo.GetClosestPointTo(ConLine.EndPoint, True)
                    If NewPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance1) Or NewPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance1) Then
                        Direction = NewPoint.GetVectorTo(ConLine.EndPoint)

                        NewPoint = ConnectedTo.GetClosestPointTo(ConLine.EndPoint, Direction.Negate, True)

                        If NewPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance1) Or NewPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance1) Then
                            NewPoint = ConnectedTo.GetClosestPointTo(ConLine.EndPoint, Direction.GetPerpendicularVector, True)

                            If NewPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance1) Or NewPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance1) Then
                                NewPoint = ConnectedTo.GetClosestPointTo(ConLine.EndPoint, Direction.GetPerpendicularVector.Negate, True)

                                If NewPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance1) Or NewPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance1) Then
                                    Dim Line2 As Line

                                    ' This is the last fallback, used when every projection landed
                                    ' on an end of ConnectedTo. It scans segments 1 to the
                                    ' second-last of ConnectedTo, so the first segment is never
                                    ' searched, for the one that contains NewPoint.
                                    For j As Integer = 1 To ConnectedTo.NumberOfVertices - 2
                                        Line2 = New Line(ConnectedTo.GetPoint3dAt(j), ConnectedTo.GetPoint3dAt(j + 1))

                                        If Line2.GetClosestPointTo(NewPoint, False) = NewPoint Then
                                            ' On the matched segment, NewPoint is placed
                                            ' ConnectionClearance away from the segment's start,
                                            ' on the side NewPoint lies. If it is level with the
                                            ' start, the side is chosen by comparing it with the
                                            ' end of ConnectedTo.
                                            If Math.Abs(Line2.StartPoint.X - Line2.EndPoint.X) < 0.1 Then
                                                If NewPoint.Y > Line2.StartPoint.Y Then
                                                    NewPoint = New Point3d(NewPoint.X, Line2.StartPoint.Y - ConnectionClearance, 0)
                                                ElseIf NewPoint.Y < Line2.EndPoint.Y Then
                                                    NewPoint = New Point3d(NewPoint.X, Line2.StartPoint.Y + ConnectionClearance, 0)
                                                Else

                                                    If NewPoint.Y > ConnectedTo.EndPoint.Y Then
                                                        NewPoint = New Point3d(NewPoint.X, Line2.StartPoint.Y - ConnectionClearance, 0)
                                                    Else

                                                        NewPoint = New Point3d(NewPoint.X, Line2.StartPoint.Y + ConnectionClearance, 0)
                                                    End If
                                                End If

                                                ' If the shifted point is off ConnectedTo, it is
                                                ' snapped to the segment's start coordinate. If that
                                                ' coincides with ConnectedTo's start, it is snapped
                                                ' to the segment's end coordinate instead.
                                                If Not ConnectedTo.GetClosestPointTo(NewPoint, False).Equals(NewPoint) Then
                                                    NewPoint = New Point3d(NewPoint.X, Line2.StartPoint.Y, 0)
                                                    If NewPoint.DistanceTo(ConnectedTo.StartPoint) < 0.01 Then
                                                        NewPoint = New Point3d(NewPoint.X, Line2.EndPoint.Y, 0)
                                                    End If
                                                End If
                                            Else
                                                ' For a segment that is not vertical, the same shift
                                                ' is applied along X: one ConnectionClearance from
                                                ' the segment's start X, then snapped back to the
                                                ' start X, or to the end X, if the result is off
                                                ' ConnectedTo.
                                                If NewPoint.X > Line2.StartPoint.X Then
                                                    NewPoint = New Point3d(Line2.StartPoint.X - ConnectionClearance, NewPoint.Y, 0)
                                                ElseIf NewPoint.X < Line2.StartPoint.X Then
                                                    NewPoint = New Point3d(Line2.StartPoint.X + ConnectionClearance, NewPoint.Y, 0)
                                                Else

                                                    If NewPoint.X > ConnectedTo.EndPoint.X Then
                                                        NewPoint = New Point3d(Line2.StartPoint.X - ConnectionClearance, NewPoint.Y, 0)
                                                    Else
                                                        NewPoint = New Point3d(Line2.StartPoint.X + ConnectionClearance, NewPoint.Y, 0)
                                                    End If
                                                End If

                                                If Not ConnectedTo.GetClosestPointTo(NewPoint, False).Equals(NewPoint) Then
                                                    NewPoint = New Point3d(Line2.StartPoint.X, NewPoint.Y, 0)
                                                    If NewPoint.DistanceTo(ConnectedTo.StartPoint) < 0.01 Then
                                                        NewPoint = New Point3d(Line2.EndPoint.X, NewPoint.Y, 0)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        Line2.Dispose()
                                    Next
                                End If
                            End If
                        End If
                    End If

                    ' Whatever point the projection steps end with, even one still at an end of
                    ' ConnectedTo, becomes the new pivot and ConLine's first vertex.
                    PivotPoint = NewPoint
                    ConLine.SetPointAt(0, New Point2d(NewPoint.X, NewPoint.Y))

                Else

                    ' Mirrors the start-point branch, but projects from ConLine's StartPoint. In
                    ' the fallback it measures the clearance from each segment's end point and
                    ' avoids ConnectedTo's end point instead of its start point.
                    NewPoint = ConnectedTo.GetClosestPointTo(ConLine.StartPoint, True)
                    If NewPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance1) Or NewPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance1) Then
                        Direction = NewPoint.GetVectorTo(ConLine.StartPoint)

                        NewPoint = ConnectedTo.GetClosestPointTo(ConLine.StartPoint, Direction.Negate, True)

                        If NewPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance1) Or NewPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance1) Then
                            NewPoint = ConnectedTo.GetClosestPointTo(ConLine.StartPoint, Direction.GetPerpendicularVector, True)

                            If NewPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance1) Or NewPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance1) Then
                                NewPoint = ConnectedTo.GetClosestPointTo(ConLine.StartPoint, Direction.GetPerpendicularVector.Negate, True)

                                If NewPoint.IsEqualTo(ConnectedTo.StartPoint, PointTolerance1) Or NewPoint.IsEqualTo(ConnectedTo.EndPoint, PointTolerance1) Then

                                    Dim Line2 As Line

                                    ' Like the start-point branch, this scan covers segments 1 to
                                    ' the second-last of ConnectedTo. Here the shift is taken from
                                    ' Line2.EndPoint, and a snapped point that hits ConnectedTo's
                                    ' end falls back to Line2.StartPoint.
                                    For j As Integer = 1 To ConnectedTo.NumberOfVertices - 2
                                        Line2 = New Line(ConnectedTo.GetPoint3dAt(j), ConnectedTo.GetPoint3dAt(j + 1))

                                        If Line2.GetClosestPointTo(NewPoint, False) = NewPoint Then
                                        If Math.Abs(Line2.StartPoint.X - Line2.EndPoint.X) < 0.1 Then
                                            If NewPoint.Y > Line2.EndPoint.Y Then
                                                NewPoint = New Point3d(NewPoint.X, Line2.EndPoint.Y - ConnectionClearance, 0)
                                            ElseIf NewPoint.Y < Line2.EndPoint.Y Then
                                                NewPoint = New Point3d(NewPoint.X, Line2.EndPoint.Y + ConnectionClearance, 0)
                                            Else

                                                If NewPoint.Y > ConnectedTo.StartPoint.Y Then
                                                    NewPoint = New Point3d(NewPoint.X, Line2.EndPoint.Y - ConnectionClearance, 0)
                                                Else
                                                    NewPoint = New Point3d(NewPoint.X, Line2.EndPoint.Y + ConnectionClearance, 0)
                                                End If
                                            End If

                                            If Not ConnectedTo.GetClosestPointTo(NewPoint, False).Equals(NewPoint) Then
                                                NewPoint = New Point3d(NewPoint.X, Line2.EndPoint.Y, 0)
                                                If NewPoint.DistanceTo(ConnectedTo.EndPoint) < 0.01 Then
                                                    NewPoint = New Point3d(NewPoint.X, Line2.StartPoint.Y, 0)
                                                End If
                                            End If
                                        Else
                                            If NewPoint.X > Line2.EndPoint.X Then
                                                NewPoint = New Point3d(Line2.EndPoint.X - ConnectionClearance, NewPoint.Y, 0)
                                            ElseIf NewPoint.X < Line2.EndPoint.X Then
                                                NewPoint = New Point3d(Line2.EndPoint.X + ConnectionClearance, NewPoint.Y, 0)
                                            Else

                                                If NewPoint.X > ConnectedTo.StartPoint.X Then
                                                    NewPoint = New Point3d(Line2.EndPoint.X - ConnectionClearance, NewPoint.Y, 0)
                                                Else
                                                    NewPoint = New Point3d(Line2.EndPoint.X + ConnectionClearance, NewPoint.Y, 0)

                                                End If
                                            End If

                                            If Not ConnectedTo.GetClosestPointTo(NewPoint, False).Equals(NewPoint) Then
                                                NewPoint = New Point3d(Line2.EndPoint.X, NewPoint.Y, 0)
                                                If NewPoint.DistanceTo(ConnectedTo.EndPoint) < 0.01 Then
                                                    NewPoint = New Point3d(Line2.StartPoint.X, NewPoint.Y, 0)
                                                End If
                                            End If
                                        End If
                                        End If

                                        Line2.Dispose()
                                    Next
                                End If
                            End If
                        End If
                    End If

                    ' In this branch too, only vertex 0 of ConLine receives the new point after
                    ' the collapse.
                    PivotPoint = NewPoint

                    ConLine.SetPointAt(0, New Point2d(NewPoint.X, NewPoint.Y))
                End If

            End If

        Catch
            ' Any exception returns False. ConLine and PivotPoint keep whatever changes were made
            ' before the failure.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Trims ConLine at PivotPointVertex, then calls CreateConnection.RerouteConnection with the
    ''' same arguments each time. The only difference is whether SymbolConnectedFrom or Nothing is
    ''' passed last.
    ''' </summary>
    Private Sub RerouteConnectionLine(ByVal isStartPoint As Boolean, ByVal PivotPointVertex As Integer, ByVal PivotPoint As Point3d _
                                      , ByVal ConLine As Polyline, ByVal NewLocation As Point3d, ByVal SymbolConnectedTo As BlockReference _
                                      , ByVal SymbolConnectedFrom As Entity, ByVal ArePointsAligned As Boolean)

        'SymbolConnectedFrom may be another Symbol OR Another ConnectionLine
        Dim PointTolerance As New Tolerance(0.01, 0.01)
        If isStartPoint Then
            ' With isStartPoint set, every vertex before PivotPointVertex is removed, counting
            ' down. The pivot vertex then becomes vertex 0. Example: with 5 vertices and a pivot
            ' vertex of 2, indices 1 and 0 are removed and 3 vertices remain.
            For i As Integer = PivotPointVertex - 1 To 0 Step -1
                ConLine.RemoveVertexAt(i)
            Next
            Dim CreateCon As New CreateConnection

            'WHETHER PivotPoint LIES ON SymbolConnectedFrom
            If TypeOf SymbolConnectedFrom Is Polyline Then
                ' When the other end is attached to a polyline connection, that polyline is passed
                ' on only if PivotPoint lies on it within 0.01.
                Dim MyPoly As Polyline = DirectCast(SymbolConnectedFrom, Polyline)

                If MyPoly.GetClosestPointTo(PivotPoint, False).IsEqualTo(PivotPoint, PointTolerance) Then
                    'CREATE CONNECTION WITH DIRECTION Vectors
                    CreateCon.RerouteConnection(PivotPoint, NewLocation, ConLine, SymbolConnectedTo, PivotPointVertex, isStartPoint, ArePointsAligned, SymbolConnectedFrom)
                Else

                    ' CREATE CONNECTION WITHOUT DIRECTION VECTORS
                    CreateCon.RerouteConnection(PivotPoint, NewLocation, ConLine, SymbolConnectedTo, PivotPointVertex, isStartPoint, ArePointsAligned, Nothing)
                End If

            Else
                ' For any other entity, SymbolConnectedFrom is passed on only when PivotPoint
                ' coincides with ConLine's far end, EndPoint here, within 0.01.
                If PivotPoint.IsEqualTo(ConLine.EndPoint, PointTolerance) Then
                    'CREATE CONNECTION WITH DIRECTION Vectors
                    CreateCon.RerouteConnection(PivotPoint, NewLocation, ConLine, SymbolConnectedTo, PivotPointVertex, isStartPoint, ArePointsAligned, SymbolConnectedFrom)
                Else

                    ' CREATE CONNECTION WITHOUT DIRECTION VECTORS
                    CreateCon.RerouteConnection(PivotPoint, NewLocation, ConLine, SymbolConnectedTo, PivotPointVertex, isStartPoint, ArePointsAligned, Nothing)
                End If
            End If

        Else
            ' Otherwise every vertex after PivotPointVertex is removed, counting down from the
            ' last, so the pivot vertex becomes the end point.
            For i As Integer = ConLine.NumberOfVertices - 1 To PivotPointVertex + 1 Step -1
                ConLine.RemoveVertexAt(i)
            Next
            Dim CreateCon As New CreateConnection
            'WHETHER PivotPoint LIES ON SymbolConnectedFrom
            If TypeOf SymbolConnectedFrom Is Polyline Then
                Dim MyPoly As Polyline = DirectCast(SymbolConnectedFrom, Polyline)
                If MyPoly.GetClosestPointTo(PivotPoint, False).IsEqualTo(PivotPoint, PointTolerance) Then
                    'CREATE CONNECTION WITH DIRECTION Vectors
                    CreateCon.RerouteConnection(PivotPoint, NewLocation, ConLine, SymbolConnectedTo, PivotPointVertex, isStartPoint, ArePointsAligned, SymbolConnectedFrom)
                Else

                    ' CREATE CONNECTION WITHOUT DIRECTION VECTORS
                    CreateCon.RerouteConnection(PivotPoint, NewLocation, ConLine, SymbolConnectedTo, PivotPointVertex, isStartPoint, ArePointsAligned, Nothing)
                End If

            Else
                ' In this direction the far end is ConLine's StartPoint, so that is the point
                ' compared with PivotPoint.
                If PivotPoint.IsEqualTo(ConLine.StartPoint, PointTolerance) Then

                    'CREATE CONNECTION WITH DIRECTION Vectors
                    CreateCon.RerouteConnection(PivotPoint, NewLocation, ConLine, SymbolConnectedTo, PivotPointVertex, isStartPoint, ArePointsAligned, SymbolConnectedFrom)
                Else

                    ' CREATE CONNECTION WITHOUT DIRECTION VECTORS
                    CreateCon.RerouteConnection(PivotPoint, NewLocation, ConLine, SymbolConnectedTo, PivotPointVertex, isStartPoint, ArePointsAligned, Nothing)
                End If
            End If
        End If
    End Sub ' RerouteConnectionLine

    ''' <summary>
    ''' Checks whether a 2D point lies inside the symbol's extents, ignoring Z. All four bounds are
    ''' inclusive, so a point on the box edge counts as inside.
    ''' </summary>
    Private Function IsPivotPointLiesOnSymbol(ByVal PivotPoint As Point2d, ByVal Extents As Extents3d)
        Dim MaxPoint As Point3d = Extents.MaxPoint
        Dim MinPoint As Point3d = Extents.MinPoint
        If (PivotPoint.X >= MinPoint.X And PivotPoint.Y >= MinPoint.Y And PivotPoint.X <= MaxPoint.X And PivotPoint.Y <= MaxPoint.Y) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' isStart chooses the direction of the scan. From the start, every segment that crosses the
    ''' symbol's extents is rerouted, with no early exit. From the end, only the first crossing
    ''' found while walking back from the last vertex is rerouted.
    ''' </summary>
    Private Sub RemoveSymbolOverlapping1(ByVal acTrans As Transaction, ByVal symbolExtents As Extents3d, ByVal Conline As Polyline, _
                                        ByVal NewLocation As Point3d, ByVal StartConnectedTo As BlockReference, _
                                        ByVal EndConnectedTo As Entity, ByVal isStart As Boolean)

        ' LineIntersectsBox fills PointCollection. The pivot is always taken from index 1 of that
        ' collection.
        Dim PointCollection As Point3dCollection = New Point3dCollection
        Dim Pivotpoint As Point3d
        Pivotpoint = New Point3d

        Dim PivotPointVertex As Integer = 0
        ' bArePointsAligned is passed on to RerouteConnectionLine. It is set when the pivot shares
        ' an X or a Y with NewLocation within 0.001.
        Dim bArePointsAligned = False
        Dim dDirection As New Vector2d

        If isStart = True Then

            ' Have to perform for each line from first to firstLine.NumberOfVertices - 2
            For i As Integer = 0 To Conline.NumberOfVertices - 2
                ' Each segment i to i+1 is tested against the symbol's box. PivotPointVertex is
                ' set to i, the segment's first vertex, before RerouteConnectionLine trims at it.
                If LineIntersectsBox(symbolExtents, Conline.GetPoint3dAt(i), Conline.GetPoint3dAt(i + 1), PointCollection) = True Then
                    Pivotpoint = PointCollection(1)
                    PivotPointVertex = i
                    If Math.Abs(Pivotpoint.X - NewLocation.X) < 0.001 Or Math.Abs(Pivotpoint.Y - NewLocation.Y) < 0.001 Then
                        bArePointsAligned = True
                    End If

                    ' PERFORM ALIGNMENTS IF THERE IS ONLY START POINT, THAT MEANS FROM LEFT SYMBOL
                    RerouteConnectionLine(isStart, PivotPointVertex, Pivotpoint, Conline, NewLocation, StartConnectedTo, EndConnectedTo, bArePointsAligned)
                End If

            Next
        Else ' REPEAT THE SAME PROCESS FOR End POINT LINE SEGMENTS
            ' Have to perform for each line from lastLine.NumberOfVertices - 1 to 1
            For i As Integer = Conline.NumberOfVertices - 1 To 1 Step -1
                If LineIntersectsBox(symbolExtents, Conline.GetPoint3dAt(i), Conline.GetPoint3dAt(i - 1), PointCollection) = True Then  'line intersects with symbol
                    ' The direction runs from vertex i back toward vertex i-1. Only whether it is
                    ' parallel to the X axis is used, and everything not parallel to X is handled
                    ' as vertical.
                    dDirection = Conline.GetPoint2dAt(i).GetVectorTo(Conline.GetPoint2dAt(i - 1)).GetNormal
                    Pivotpoint = PointCollection(1)

                    If dDirection.IsParallelTo(Vector2d.XAxis) Then  'Last Segment is parallel to X
                        ' If the crossing lies within Clearance of vertex i-1 along the segment,
                        ' the pivot snaps to that vertex. Example: with Clearance 5, a crossing at
                        ' X 10 and vertex i-1 at X 12 differ by 2, so the pivot moves to vertex
                        ' i-1.
                        If Math.Abs(Pivotpoint.X - Conline.GetPoint3dAt(i - 1).X) < Clearance Then 'Last Segment is shorter than Clearance
                            Pivotpoint = Conline.GetPoint3dAt(i - 1)
                            PivotPointVertex = i - 1
                        End If
                    Else
                        If Math.Abs(Pivotpoint.Y - Conline.GetPoint3dAt(i - 1).Y) < Clearance Then
                            Pivotpoint = Conline.GetPoint3dAt(i - 1)
                            PivotPointVertex = i - 1
                        End If
                    End If

                    ' A pivot still inside the box is pushed Clearance along the segment's axis.
                    ' It moves toward the side where one Clearance step ends outside the box.
                    ' Example: with the box spanning X 0 to 20 and Clearance 5, a pivot at X 18
                    ' tests 23, which is outside, so it moves to 23.
                    If IsPivotPointLiesOnSymbol(New Point2d(Pivotpoint.X, Pivotpoint.Y), symbolExtents) Then
                        If dDirection.IsParallelTo(Vector2d.XAxis) Then
                            If IsPivotPointLiesOnSymbol(New Point2d(Pivotpoint.X + Clearance, Pivotpoint.Y), symbolExtents) Then
                                Pivotpoint = New Point3d(Pivotpoint.X - Clearance, Pivotpoint.Y, 0)
                            Else
                                Pivotpoint = New Point3d(Pivotpoint.X + Clearance, Pivotpoint.Y, 0)
                            End If
                        Else
                            If IsPivotPointLiesOnSymbol(New Point2d(Pivotpoint.X, Pivotpoint.Y + Clearance), symbolExtents) Then
                                Pivotpoint = New Point3d(Pivotpoint.X, Pivotpoint.Y - Clearance, 0)
                            Else
                                Pivotpoint = New Point3d(Pivotpoint.X, Pivotpoint.Y + Clearance, 0)
                            End If
                        End If
                        ' The pushed pivot is inserted as a new vertex at index i+1, and that
                        ' index becomes the trim point passed to RerouteConnectionLine.
                        Conline.AddVertexAt(i + 1, New Point2d(Pivotpoint.X, Pivotpoint.Y), 0#, 0#, 0#)
                        PivotPointVertex = i + 1
                    End If

                    If Math.Abs(Pivotpoint.X - NewLocation.X) < 0.001 Or Math.Abs(Pivotpoint.Y - NewLocation.Y) < 0.001 Then
                        bArePointsAligned = True
                    End If

                    ' PERFORM ALIGNMENTS IF THERE IS ONLY END POINT, THAT MEANS FROM RIGHT SYMBOL
                    RerouteConnectionLine(isStart, PivotPointVertex, Pivotpoint, Conline, NewLocation, StartConnectedTo, EndConnectedTo, bArePointsAligned)
                    ' Only the crossing nearest the end of the connection is handled, and the loop
                    ' stops once ConLine has been rerouted.
                    Exit For
                End If
            Next
        End If
    End Sub
End Class
