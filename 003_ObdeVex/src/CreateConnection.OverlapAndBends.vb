' Keeps a connection polyline between two symbols on the drawing grid, away from other
' connections, and free of needless bends near its ports. RouteToGrid snaps a routed point to
' GRIDUNIT. CheckIfConnectionOverlap repeatedly asks NotLetConnectionsToOverlap whether a segment
' overlaps another connection; when it does, that segment is shifted one spacing step sideways,
' and a clearance offset carried between calls makes each later probe reach farther.
' RemoveUnNecessaryBend pulls a detouring segment onto the line just outside the start or end
' port; it temporarily drops doubled port vertices and puts them back afterwards, with
' RestoreDuplicatePortVertices doing this on early exits. GetSymbolEntitesBounds turns a symbol's
' entities into handle-keyed world-space rectangles and reports a port line vector.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Math
Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_InsertSymbol


Partial Public Class CreateConnection
    'This is to store first point and second point so that if the symbol is moved these points can be updated.
    'this is to store the distance between the  connections if there are overlapping

    Private Function RouteToGrid(tempPoint As Point2d, PrevPoint As Point2d, IsNearestGrid As Boolean) As Point2d
        ' Snaps a point to the grid, or returns the farther grid candidate when IsNearestGrid is
        ' False. A zero GRIDUNIT disables snapping, and the point is returned unchanged.
        If GRIDUNIT.Equals(New Point2d()) Then
            Return tempPoint
        Else
            Dim DOCGridunitX As Double = GRIDUNIT.X
            Dim DOCGridunitY As Double = GRIDUNIT.Y
            ' VB Mod keeps the sign of the dividend, so adding the unit and taking Mod again maps
            ' any coordinate into [0, unit); for example, X = -0.3 with unit 2.5 gives 2.2. A
            ' remainder below 0.01, or within 0.01 of the unit, counts as on grid, so 4.995 passes
            ' for unit 2.5. Only a point on grid in both X and Y is returned as is.
            If (((tempPoint.X Mod DOCGridunitX) + DOCGridunitX) Mod DOCGridunitX < 0.01 Or ((tempPoint.X Mod DOCGridunitX) + DOCGridunitX) Mod DOCGridunitX >= DOCGridunitX - 0.01) And (((tempPoint.Y Mod DOCGridunitY) + DOCGridunitY) Mod DOCGridunitY < 0.01 Or ((tempPoint.Y Mod DOCGridunitY) + DOCGridunitY) Mod DOCGridunitY >= DOCGridunitY - 0.01) Then
                Return tempPoint
            Else
                Dim Point1, point2 As Point2d
                ' Only the coordinate along the segment from PrevPoint is snapped, so the segment
                ' stays vertical or horizontal; a diagonal one has both snapped. Point1 is the
                ' ceiling candidate and point2 the floor one, each computed after rounding to 3
                ' decimals to drop float noise; for example, a vertical segment at Y = 3.7 with
                ' unit 2.5 gives 5 and 2.5.
                If Abs(tempPoint.X - PrevPoint.X) < 0.01 Then
                    Point1 = New Point2d(tempPoint.X, Ceiling(Math.Round(tempPoint.Y, 3) / DOCGridunitY) * DOCGridunitY)
                    point2 = New Point2d(tempPoint.X, Math.Floor(Math.Round(tempPoint.Y, 3) / DOCGridunitY) * DOCGridunitY)
                ElseIf Abs(tempPoint.Y - PrevPoint.Y) < 0.01 Then
                    Point1 = New Point2d(Ceiling(Math.Round(tempPoint.X, 3) / DOCGridunitX) * DOCGridunitX, tempPoint.Y)
                    point2 = New Point2d(Math.Floor(Math.Round(tempPoint.X, 3) / DOCGridunitX) * DOCGridunitX, tempPoint.Y)
                Else
                    Point1 = New Point2d(Ceiling(Math.Round(tempPoint.X, 3) / DOCGridunitX) * DOCGridunitX, Ceiling(Math.Round(tempPoint.Y, 3) / DOCGridunitY) * DOCGridunitY)
                    point2 = New Point2d(Math.Floor(Math.Round(tempPoint.X, 3) / DOCGridunitX) * DOCGridunitX, Math.Floor(Math.Round(tempPoint.Y, 3) / DOCGridunitY) * DOCGridunitY)
                End If

                ' With IsNearestGrid False the farther candidate wins: in the 3.7 example the
                ' distances are 1.3 and 1.2, so 5 is returned, while 2.5 is returned when the
                ' nearest is asked for. When the distances are equal, point2 (the floor) is
                ' returned in both modes.
                If Not IsNearestGrid Then
                    If Point1.GetDistanceTo(tempPoint) > point2.GetDistanceTo(tempPoint) Then
                        Return Point1
                    Else
                        Return point2
                    End If
                Else

                    If Point1.GetDistanceTo(tempPoint) < point2.GetDistanceTo(tempPoint) Then
                        Return Point1
                    Else
                        Return point2
                    End If
                End If
            End If

        End If

    End Function

    ''' <summary>
    ''' Shifts overlapping segments of ConPline until a full pass finds none, then reconnects the
    ''' original end points. Nothing is done when FirstSymObjId is null.
    ''' </summary>
    Private Sub CheckIfConnectionOverlap(FirstSymObjId As ObjectId, SecondSymObjId As ObjectId, ConPline As Polyline, acTrans As Transaction, objidcol As ObjectIdCollection)
        If Not FirstSymObjId.IsNull Then
            ' vector2d starts at the origin and is passed ByRef to every
            ' NotLetConnectionsToOverlap call. It accumulates the total offset applied so far, so
            ' each later probe looks farther away.
            Dim vector2d As New Point2d()
            Dim StartPoinMod As New Point2d()
            Dim EndPointMod As New Point2d()
            ' The end points are saved because shifting the first or last segment moves vertex 0
            ' or the last vertex away from the ports.
            StartPoinMod = ConPline.GetPoint2dAt(0)
            EndPointMod = ConPline.GetPoint2dAt(ConPline.NumberOfVertices - 1)
            Dim CheckNextOverlapping = True
            While (CheckNextOverlapping)

                ' On a shift, the moved segment is written back and the For is left, so the scan
                ' restarts from segment 0 with the new geometry. Since any shift exits the For,
                ' the While ends only after a pass in which no segment was shifted.
                For i As Integer = 0 To ConPline.NumberOfVertices - 2
                    Dim startpt As Point3d = ConPline.GetPoint3dAt(i)
                    Dim EndPt As Point3d = ConPline.GetPoint3dAt(i + 1)
                    ' A call that makes no shift returns Nothing, which the = True test treats as
                    ' False, so only an applied shift counts.
                    If (NotLetConnectionsToOverlap(acTrans, i, FirstSymObjId, SecondSymObjId, startpt, EndPt, ConPline, objidcol, vector2d) = True) Then
                        CheckNextOverlapping = True
                        ' Moving both vertices of segment i also moves the ends it shares with the
                        ' neighbouring segments, so those stretch and the path stays connected.
                        ConPline.SetPointAt(i, New Point2d(startpt.X, startpt.Y))
                        ConPline.SetPointAt(i + 1, New Point2d(EndPt.X, EndPt.Y))
                        Exit For
                    Else
                        CheckNextOverlapping = False
                    End If

                Next

            End While

            ' If a shift moved an end, the saved port point is inserted as a new vertex rather
            ' than the vertex being moved back. This keeps the shifted segment and adds a leg to
            ' the port.
            If Not StartPoinMod.Equals(ConPline.GetPoint2dAt(0)) Then
                ConPline.AddVertexAt(0, StartPoinMod, 0, 0, 0)
            End If
            If Not EndPointMod.Equals(ConPline.GetPoint2dAt(ConPline.NumberOfVertices - 1)) Then
                ConPline.AddVertexAt(ConPline.NumberOfVertices, EndPointMod, 0, 0, 0)
            End If
        End If
    End Sub

    'this method will give the new points with tolerance to the original polyline and also where the polyline length has been checked
    ' With tolerance then return some value to original polyline points

    Private Function NotLetConnectionsToOverlap(acTrans As Transaction, VertexToModify As Integer, FirstSymbolObjID As ObjectId, SecondSymbolObjID As ObjectId, ByRef startPoint As Point3d, ByRef endPoint As Point3d, OriginalConnection As Polyline, ConnObjCol As ObjectIdCollection, ByRef SymbolClearanceForOverlapping As Point2d)

        ' Tests one segment, given by startPoint and endPoint, against other connections. If it
        ' overlaps, the segment is moved one step sideways through the ByRef points,
        ' SymbolClearanceForOverlapping grows by that step, and True is returned. No overlap, a
        ' diagonal segment or any exception gives no shift and a Nothing result.
        Dim PointOkAtValue As String = Nothing
        Dim IsCheckStartSymHoriz As Boolean = False
        Dim IsCheckEndSymHoriz As Boolean = False
        ' The smaller probe offset is used only next to a port symbol. That applies when the
        ' connection starts with a doubled vertex and the segment begins at vertex 2, or ends with
        ' a doubled vertex and the segment begins at vertex count minus 4, and IsPortSymbol is
        ' True for that symbol.
        If Not FirstSymbolObjID.IsNull Then
            If (OriginalConnection.GetPoint3dAt(0) = OriginalConnection.GetPoint3dAt(1)) Then
                If (VertexToModify = 2) Then 'Seconds loop Check for vertex id 2 and 4 
                    IsCheckStartSymHoriz = oSymProp.IsPortSymbol(FirstSymbolObjID)
                End If
            End If
        End If
        If Not SecondSymbolObjID.IsNull Then

            If ((OriginalConnection.GetPoint3dAt(OriginalConnection.NumberOfVertices - 1) = OriginalConnection.GetPoint3dAt(OriginalConnection.NumberOfVertices - 2))) Then
                If (VertexToModify = OriginalConnection.NumberOfVertices - 4) Then
                    IsCheckEndSymHoriz = oSymProp.IsPortSymbol(SecondSymbolObjID)
                End If
            End If
        End If

        ' The step size is DistanceBetweenLines raised to at least one grid unit per axis; for
        ' example, spacing 1 with unit 2.5 gives a step of 2.5.
        Dim OverlapHorzline As Double = DistanceBetweenLines
        Dim OverlapVertline As Double = DistanceBetweenLines
        If OverlapHorzline < GRIDUNIT.Y Then
            OverlapHorzline = GRIDUNIT.Y
        End If
        If OverlapVertline < GRIDUNIT.X Then
            OverlapVertline = GRIDUNIT.X
        End If

        Try

            Dim count = 0
            ' The segment is carried in a throwaway two-vertex polyline for
            ' CheckForOverlappingConnections. ObjSettingsutility is read from the document once
            ' and reused by later calls.
            Dim polline As New Polyline(2)
            polline.AddVertexAt(0, New Point2d(startPoint.X, startPoint.Y), 0.0, 0.0, 0.0)
            polline.AddVertexAt(1, New Point2d(endPoint.X, endPoint.Y), 0.0, 0.0, 0.0)
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = CUtility.ReadData(acDocument)
            End If

            If PublicFunctions.CheckForOverlappingConnections(polline, ConnObjCol, acTrans, ObjSettingsutility, OriginalConnection.ObjectId) Then
                ' For a horizontal segment, a probe copy is placed below it: one step down near a
                ' port symbol, otherwise the accumulated Y clearance plus a step plus the spacing.
                ' If CheckIntersectionWithSymbolEntity reports a hit on either symbol, the segment
                ' moves up (TOPTOBOTTOM); otherwise it moves down (BOTTOMTOTOP). For example,
                ' spacing 1, step 2.5 and clearance 0 probe 3.5 below and then move the segment
                ' 2.5 down.
                If Abs(startPoint.Y - endPoint.Y) < 0.01 Then
                    Dim PolyLineToCheck = New Polyline(2)

                    If IsCheckStartSymHoriz Or IsCheckEndSymHoriz Then
                        PolyLineToCheck.AddVertexAt(0, New Point2d(startPoint.X, startPoint.Y - OverlapHorzline), 0.0, 0.0, 0.0)
                        PolyLineToCheck.AddVertexAt(1, New Point2d(endPoint.X, endPoint.Y - OverlapHorzline), 0.0, 0.0, 0.0)
                    Else
                        PolyLineToCheck.AddVertexAt(0, New Point2d(startPoint.X, startPoint.Y - (SymbolClearanceForOverlapping.Y + OverlapHorzline + DistanceBetweenLines)), 0.0, 0.0, 0.0)
                        PolyLineToCheck.AddVertexAt(1, New Point2d(endPoint.X, endPoint.Y - (SymbolClearanceForOverlapping.Y + OverlapHorzline + DistanceBetweenLines)), 0.0, 0.0, 0.0)
                    End If

                    If CheckIntersectionWithSymbolEntity(FirstSymbolDict, PolyLineToCheck, False) OrElse CheckIntersectionWithSymbolEntity(SecondSymbolDict, PolyLineToCheck, False) Then
                        PointOkAtValue = "TOPTOBOTTOM"
                    Else
                        PointOkAtValue = "BOTTOMTOTOP"
                    End If

                ElseIf Abs(startPoint.X - endPoint.X) < 0.01 Then
                    ' Vertical segments mirror this with a probe to the left: a hit moves the
                    ' segment right (RIGHTTLEFT), a miss moves it left (LEFTTORIGHT). A segment
                    ' that is neither horizontal nor vertical within 0.01 leaves PointOkAtValue as
                    ' Nothing and is not moved.
                    Dim PolyLineToCheck = New Polyline(2)
                    If IsCheckStartSymHoriz Or IsCheckEndSymHoriz Then
                        PolyLineToCheck.AddVertexAt(0, New Point2d(startPoint.X - OverlapVertline, startPoint.Y), 0.0, 0.0, 0.0)
                        PolyLineToCheck.AddVertexAt(1, New Point2d(endPoint.X - OverlapVertline, endPoint.Y), 0.0, 0.0, 0.0)
                    Else
                        PolyLineToCheck.AddVertexAt(0, New Point2d(startPoint.X - (SymbolClearanceForOverlapping.X + OverlapVertline + DistanceBetweenLines), startPoint.Y), 0.0, 0.0, 0.0)
                        PolyLineToCheck.AddVertexAt(1, New Point2d(endPoint.X - (SymbolClearanceForOverlapping.X + OverlapVertline + DistanceBetweenLines), endPoint.Y), 0.0, 0.0, 0.0)
                    End If
                    If CheckIntersectionWithSymbolEntity(FirstSymbolDict, PolyLineToCheck, False) OrElse CheckIntersectionWithSymbolEntity(SecondSymbolDict, PolyLineToCheck, False) Then
                        PointOkAtValue = "RIGHTTLEFT"
                    Else
                        PointOkAtValue = "LEFTTORIGHT"

                    End If
                End If
                ' Each move adds the step to the matching clearance component (Y for horizontal, X
                ' for vertical), so a later overlap on the same connection probes one step
                ' farther. Z is reset to 0 in the returned points.
                If PointOkAtValue = "BOTTOMTOTOP" Then
                    startPoint = New Point3d(startPoint.X, startPoint.Y - OverlapHorzline, 0)
                    endPoint = New Point3d(endPoint.X, endPoint.Y - OverlapHorzline, 0)
                    SymbolClearanceForOverlapping = New Point2d(SymbolClearanceForOverlapping.X, SymbolClearanceForOverlapping.Y + OverlapHorzline)
                    Return True

                ElseIf PointOkAtValue = "TOPTOBOTTOM" Then
                    startPoint = New Point3d(startPoint.X, startPoint.Y + OverlapHorzline, 0)
                    endPoint = New Point3d(endPoint.X, endPoint.Y + OverlapHorzline, 0)
                    SymbolClearanceForOverlapping = New Point2d(SymbolClearanceForOverlapping.X, SymbolClearanceForOverlapping.Y + OverlapHorzline)
                    Return True

                ElseIf PointOkAtValue = "LEFTTORIGHT" Then
                    startPoint = New Point3d(startPoint.X - OverlapVertline, startPoint.Y, 0)
                    endPoint = New Point3d(endPoint.X - OverlapVertline, endPoint.Y, 0)
                    SymbolClearanceForOverlapping = New Point2d(SymbolClearanceForOverlapping.X + OverlapVertline, SymbolClearanceForOverlapping.Y)
                    Return True

                ElseIf PointOkAtValue = "RIGHTTLEFT" Then
                    startPoint = New Point3d(startPoint.X + OverlapVertline, startPoint.Y, 0)
                    endPoint = New Point3d(endPoint.X + OverlapVertline, endPoint.Y, 0)
                    SymbolClearanceForOverlapping = New Point2d(SymbolClearanceForOverlapping.X + OverlapVertline, SymbolClearanceForOverlapping.Y)
                    Return True

                End If

            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Near the start port (IsStartPoint) or the end port, finds the first segment lying farther
    ''' than SymbolClearanceWOTol from the point just outside the port. If the shortcut path is
    ''' free, that segment is pulled onto the port point's line to remove a detour.
    ''' FirstModifiedVertex names a vertex that must not be rewritten; it defaults to 100.
    ''' </summary>
    Private Sub RemoveUnNecessaryBend(PortLineVector As Vector3d, ConPline As Polyline, IsStartPoint As Boolean, Optional ByVal FirstModifiedVertex As Integer = 100)
        ' Any exception ends the method silently, and edits made so far, including the removal of
        ' doubled vertices, stay in place.
        Try
            ' Connections of five or fewer vertices are left unchanged.
            If ConPline.NumberOfVertices > 5 Then
                Dim Tolerence = New Tolerance(0.01, 0.01)
                Dim FirstPoint, PntMoveRightLeft, PntFreeMoveRightLleft As New Point3d()
                Dim IsDirectionChanged As Boolean = False
                Dim orgStart As Point3d = ConPline.StartPoint
                Dim orgEnd As Point3d = ConPline.EndPoint
                ' A repeated first or last vertex is removed so that indices count real bends. The
                ' end check is taken before the start removal, so both flags describe the incoming
                ' polyline, and they drive the restore steps at the end.
                Dim isDuplicateEndRemoved As Boolean = ConPline.GetPoint3dAt(ConPline.NumberOfVertices - 1).Equals(ConPline.GetPoint3dAt(ConPline.NumberOfVertices - 2))
                Dim isDuplicateStartRemoved As Boolean = ConPline.GetPoint3dAt(0).Equals(ConPline.GetPoint3dAt(1))
                If isDuplicateStartRemoved Then ConPline.RemoveVertexAt(0)
                If isDuplicateEndRemoved Then ConPline.RemoveVertexAt(ConPline.NumberOfVertices - 1)
                If IsStartPoint Then
                    ' When vertex 2 is the one already moved, no bend is changed, and the
                    ' duplicates are put back before leaving.
                    If FirstModifiedVertex = 2 Then
                        RestoreDuplicatePortVertices(ConPline, isDuplicateStartRemoved, isDuplicateEndRemoved)
                        Exit Sub
                    End If
                    FirstPoint = ConPline.StartPoint
                    ' FirstPoint is the port point pushed out along PortLineVector by
                    ' SymbolClearanceWOTol.
                    FirstPoint = FirstPoint.TransformBy(Matrix3d.Displacement(PortLineVector.MultiplyBy(SymbolClearanceWOTol)))
                    Dim NecessaryBendExiststoRemove As Integer = 0 'this variable to check if any bend exist after moving the vertex to symbol bounding box ensuring firstpoint to vertex path is clean and free from collision with symbol entities
                    ' Scans segments from vertex 2 up to about the middle of the polyline. The
                    ' first horizontal segment whose Y, or vertical segment whose X, is farther
                    ' than the clearance from FirstPoint is the bend to remove. PntMoveRightLeft
                    ' is that segment's start projected onto FirstPoint's line, and
                    ' PntFreeMoveRightLleft is its next vertex projected the same way.
                    For i As Integer = 2 To ConPline.NumberOfVertices / 2 Step 1
                        Dim Pnt1 As Point3d = ConPline.GetPoint3dAt(i)
                        Dim Pnt2 As Point3d = ConPline.GetPoint3dAt(i + 1)
                        Dim Vector = Pnt1.GetVectorTo(Pnt2).GetNormal
                        If Vector.IsParallelTo(Vector3d.XAxis, Tolerence) Then ' BoundingBox edge parallel to X axis

                            If Math.Abs(FirstPoint.Y - Pnt1.Y) > SymbolClearanceWOTol Then 'exit condition  if firstpoint Y & vertex Y  > clearance dist
                                PntMoveRightLeft = (New Point3d(Pnt1.X, FirstPoint.Y, 0))
                                NecessaryBendExiststoRemove = i
                                ' Both branches project vertex i plus 1; they differ only in
                                ' IsDirectionChanged, which is set when that vertex is not level
                                ' with Pnt1 within 0.01.
                                If Math.Abs(ConPline.GetPoint3dAt(i + 1).Y - Pnt1.Y) < 0.01 Then
                                    PntFreeMoveRightLleft = New Point3d(ConPline.GetPoint3dAt(i + 1).X, FirstPoint.Y, 0)
                                Else
                                    IsDirectionChanged = True
                                    PntFreeMoveRightLleft = New Point3d(Pnt2.X, FirstPoint.Y, 0)
                                End If

                                Exit For
                            End If
                        ElseIf Vector.IsParallelTo(Vector3d.YAxis, Tolerence) Then
                            If Not (Math.Abs(FirstPoint.X - Pnt1.X) < SymbolClearanceWOTol) Then
                                PntMoveRightLeft = New Point3d(FirstPoint.X, Pnt1.Y, 0)
                                NecessaryBendExiststoRemove = i
                                If Math.Abs(ConPline.GetPoint3dAt(i + 1).X - Pnt1.X) < 0.01 Then
                                    PntFreeMoveRightLleft = New Point3d(FirstPoint.X, ConPline.GetPoint3dAt(i + 1).Y, 0)
                                Else
                                    IsDirectionChanged = True
                                    PntFreeMoveRightLleft = New Point3d(FirstPoint.X, Pnt2.Y, 0)
                                End If
                                Exit For
                            End If
                        End If

                    Next
                    ' No change is made when no bend was found or when the bend vertex is
                    ' FirstModifiedVertex. The path FirstPoint to PntMoveRightLeft to
                    ' PntFreeMoveRightLleft must be free first.
                    If NecessaryBendExiststoRemove > 0 And Not NecessaryBendExiststoRemove.Equals(FirstModifiedVertex) Then 'Vertex4 # checks condition for diretion ch
                        If isConnectionPathFreeUsingEntity(FirstPoint, PntMoveRightLeft, PntFreeMoveRightLleft) Then 'checks startpoint to vertex2 & vertex2 to vertex#
                            ' With a direction change, the leg to vertex i minus 2 is also checked
                            ' and vertices i and i minus 1 are rewritten. Otherwise the leg to
                            ' vertex i plus 1 is checked and vertices i and i plus 1 are
                            ' rewritten. In both cases vertex 2 becomes FirstPoint, and the
                            ' neighbouring index must not be FirstModifiedVertex.
                            If IsDirectionChanged And Not ((NecessaryBendExiststoRemove - 1).Equals(FirstModifiedVertex)) Then 'if Direction changed then we need to have a 4 th vertex( 5th vertex same as vertex3 of orginal) hereby checking 
                                If isConnectionPathFreeUsingEntity(PntMoveRightLeft, PntFreeMoveRightLleft, ConPline.GetPoint3dAt(NecessaryBendExiststoRemove - 2)) Then 'vertex # to vertex3 to vertex5 for collision
                                    ConPline.SetPointAt(2, New Point2d(FirstPoint.X, FirstPoint.Y))
                                    ConPline.SetPointAt(NecessaryBendExiststoRemove, New Point2d(PntMoveRightLeft.X, PntMoveRightLeft.Y))
                                    ConPline.SetPointAt(NecessaryBendExiststoRemove - 1, New Point2d(PntFreeMoveRightLleft.X, PntFreeMoveRightLleft.Y))
                                End If
                            ElseIf Not IsDirectionChanged AndAlso Not NecessaryBendExiststoRemove + 1 = FirstModifiedVertex Then
                                If isConnectionPathFreeUsingEntity(PntMoveRightLeft, PntFreeMoveRightLleft, ConPline.GetPoint3dAt(NecessaryBendExiststoRemove + 1)) Then
                                    ConPline.SetPointAt(2, New Point2d(FirstPoint.X, FirstPoint.Y))
                                    ConPline.SetPointAt(NecessaryBendExiststoRemove, New Point2d(PntMoveRightLeft.X, PntMoveRightLeft.Y))
                                    ConPline.SetPointAt(NecessaryBendExiststoRemove + 1, New Point2d(PntFreeMoveRightLleft.X, PntFreeMoveRightLleft.Y))
                                End If

                            End If
                        End If
                    End If
                Else
                    ' Mirror of the start case from the end: vertex count minus 3 plays the role
                    ' of vertex 2, and the scan runs backward from it to about the middle, pairing
                    ' each vertex with the one before it.
                    If FirstModifiedVertex.Equals(ConPline.NumberOfVertices - 3) Then
                        RestoreDuplicatePortVertices(ConPline, isDuplicateStartRemoved, isDuplicateEndRemoved)
                        Exit Sub
                    End If
                    FirstPoint = ConPline.EndPoint
                    FirstPoint = FirstPoint.TransformBy(Matrix3d.Displacement(PortLineVector.MultiplyBy(SymbolClearanceWOTol)))
                    Dim NecessaryBendExiststoRemove As Integer = 0
                    For i As Integer = ConPline.NumberOfVertices - 3 To ConPline.NumberOfVertices / 2 Step -1
                        Dim Pnt1 As Point3d = ConPline.GetPoint3dAt(i)
                        Dim Pnt2 As Point3d = ConPline.GetPoint3dAt(i - 1)
                        Dim Vector = Pnt1.GetVectorTo(Pnt2).GetNormal
                        If Vector.IsParallelTo(Vector3d.XAxis, Tolerence) Then ' BoundingBox edge parallel to X axis
                            If Math.Abs(FirstPoint.Y - Pnt1.Y) > SymbolClearanceWOTol Then 'exit condition  if firstpoint Y & vertex Y  > clearance dist
                                PntMoveRightLeft = (New Point3d(Pnt1.X, FirstPoint.Y, 0))
                                NecessaryBendExiststoRemove = i
                                ' Here the flag is set when the previous vertex Pnt2 is level with
                                ' Pnt1, and Pnt2 is then projected; otherwise vertex i plus 1 is
                                ' projected. The vertical branch below follows the same rule on X.
                                If Math.Abs(Pnt2.Y - Pnt1.Y) < 0.01 Then
                                    IsDirectionChanged = True
                                    PntFreeMoveRightLleft = New Point3d(Pnt2.X, FirstPoint.Y, 0)
                                Else
                                    PntFreeMoveRightLleft = New Point3d(ConPline.GetPoint3dAt(i + 1).X, FirstPoint.Y, 0)
                                End If
                                Exit For
                            End If
                        ElseIf Vector.IsParallelTo(Vector3d.YAxis, Tolerence) Then
                            If Math.Abs(FirstPoint.X - Pnt1.X) > SymbolClearanceWOTol Then ' Exit condition if firstpoint X & vertex X difference> bounding box clearance then exit
                                PntMoveRightLeft = New Point3d(FirstPoint.X, Pnt1.Y, 0)
                                NecessaryBendExiststoRemove = i
                                If Math.Abs(Pnt2.X - Pnt1.X) < 0.01 Then 'If the necessary bend to remove or merge then the Direction change is true
                                    IsDirectionChanged = True
                                    PntFreeMoveRightLleft = New Point3d(FirstPoint.X, Pnt2.Y, 0)
                                Else ' else normal Vector len is greater than 0.01
                                    PntFreeMoveRightLleft = New Point3d(FirstPoint.X, ConPline.GetPoint3dAt(i + 1).Y, 0)
                                End If

                                Exit For
                            End If
                        End If
                    Next
                    ' Only a found bend is required at this stage; FirstModifiedVertex is compared
                    ' with the neighbouring index instead. With a direction change the leg to
                    ' vertex i minus 2 is checked, otherwise the leg to vertex i plus 2, before
                    ' vertex count minus 3 becomes FirstPoint.
                    If NecessaryBendExiststoRemove > 0 Then
                        If isConnectionPathFreeUsingEntity(FirstPoint, PntMoveRightLeft, PntFreeMoveRightLleft) Then
                            'if Direction changed is at vertex to modify then we don't remove the bend instead we check smooth bend

                            If IsDirectionChanged AndAlso Not FirstModifiedVertex.Equals(NecessaryBendExiststoRemove - 1) Then 'vector len is 0.01 then | IsDirectionChanged
                                If isConnectionPathFreeUsingEntity(PntMoveRightLeft, PntFreeMoveRightLleft, ConPline.GetPoint3dAt(NecessaryBendExiststoRemove - 2)) Then
                                    ConPline.SetPointAt(ConPline.NumberOfVertices - 3, New Point2d(FirstPoint.X, FirstPoint.Y))
                                    ConPline.SetPointAt(NecessaryBendExiststoRemove, New Point2d(PntMoveRightLeft.X, PntMoveRightLeft.Y))
                                    ConPline.SetPointAt(NecessaryBendExiststoRemove - 1, New Point2d(PntFreeMoveRightLleft.X, PntFreeMoveRightLleft.Y))
                                End If

                            ElseIf Not IsDirectionChanged AndAlso Not FirstModifiedVertex.Equals(NecessaryBendExiststoRemove + 1) Then

                                If isConnectionPathFreeUsingEntity(PntMoveRightLeft, PntFreeMoveRightLleft, ConPline.GetPoint3dAt(NecessaryBendExiststoRemove + 2)) Then
                                    ConPline.SetPointAt(ConPline.NumberOfVertices - 3, New Point2d(FirstPoint.X, FirstPoint.Y))
                                    ConPline.SetPointAt(NecessaryBendExiststoRemove, New Point2d(PntMoveRightLeft.X, PntMoveRightLeft.Y))
                                    ConPline.SetPointAt(NecessaryBendExiststoRemove + 1, New Point2d(PntFreeMoveRightLleft.X, PntFreeMoveRightLleft.Y))
                                End If
                            End If
                        End If

                    End If
                End If
                ' The original end points are re-added as extra vertices if the edits moved them.
                ' Then each doubled port vertex removed earlier is doubled again, unless the last
                ' or first two vertices already match.
                If ConPline.StartPoint <> orgStart Then ConPline.AddVertexAt(0, New Point2d(orgStart.X, orgStart.Y), 0.0, 0.0, 0.0)
                If ConPline.EndPoint <> orgEnd Then ConPline.AddVertexAt(ConPline.NumberOfVertices, New Point2d(orgEnd.X, orgEnd.Y), 0.0, 0.0, 0.0)
                If isDuplicateEndRemoved Then
                    If Not ConPline.GetPoint3dAt(ConPline.NumberOfVertices - 1).Equals(ConPline.GetPoint3dAt(ConPline.NumberOfVertices - 2)) Then ConPline.AddVertexAt(ConPline.NumberOfVertices, ConPline.GetPoint2dAt(ConPline.NumberOfVertices - 1), 0.0, 0.0, 0.0)
                End If
                If isDuplicateStartRemoved Then
                    If Not ConPline.GetPoint3dAt(0).Equals(ConPline.GetPoint3dAt(1)) Then ConPline.AddVertexAt(0, ConPline.GetPoint2dAt(0), 0.0, 0.0, 0.0)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Appends a copy of the last vertex and inserts a copy of the first, each according to its
    ''' flag, restoring the doubled vertices that RemoveUnNecessaryBend removed before it exits
    ''' early.
    ''' </summary>
    Private Sub RestoreDuplicatePortVertices(ConPline As Polyline, isDuplicateStartRemoved As Boolean, isDuplicateEndRemoved As Boolean)
        If isDuplicateEndRemoved Then ConPline.AddVertexAt(ConPline.NumberOfVertices, ConPline.GetPoint2dAt(ConPline.NumberOfVertices - 1), 0.0, 0.0, 0.0)
        If isDuplicateStartRemoved Then ConPline.AddVertexAt(0, ConPline.GetPoint2dAt(0), 0.0, 0.0, 0.0)
    End Sub

    'To get symbol bubuilds symbol polylines dic<handles,polylines>
    Private Function GetSymbolEntitesBounds(acTrans As Transaction, SymbolObjId As ObjectId, FirstPoint As Point3d, SecondPoint As Point3d, ByRef PortLineVector As Vector3d, ByRef IsConnectionPortOnBoundingBox As Boolean) As Dictionary(Of String, Polyline)
        ' Returns Nothing for a null symbol, leaving both ByRef values as passed. Otherwise, each
        ' entity of the block definition that has bounds becomes a world-space rectangle keyed by
        ' handle. PortLineVector gets the first nonzero GetPortLineVector result from a line or
        ' polyline, or the GetPortLineVectorForExtPort result for a port symbol.
        ' IsConnectionPortOnBoundingBox is only ever set to True here, so its incoming value is
        ' kept otherwise.
        Dim IsPortLineVectorFound As Boolean = False
        Dim SymbolDict As New Dictionary(Of String, Polyline)
        If SymbolObjId.IsNull Then Return Nothing
        ' Assigning Nothing to a Vector3d gives the zero vector, which stays the result unless a
        ' later step sets it.
        PortLineVector = Nothing
        Dim Tolerence = New Tolerance(0.01, 0.01)
        Dim ConnectorLine = New Polyline()
        ConnectorLine.AddVertexAt(0, New Point2d(FirstPoint.X, FirstPoint.Y), 0, 0, 0)
        ConnectorLine.AddVertexAt(1, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)
        Dim InsBlkRef As BlockReference = acTrans.GetObject(SymbolObjId, OpenMode.ForRead)
        Dim ExtPorts As New ObjectIdCollection
        Dim ExtBasePoint As New Point3d
        Dim acBlkTblRec As BlockTableRecord
        acBlkTblRec = acTrans.GetObject(InsBlkRef.BlockTableRecord, OpenMode.ForRead)
        Dim acEnt As DBObject
        For Each ObjId In acBlkTblRec
            acEnt = acTrans.GetObject(ObjId, OpenMode.ForRead)

            If acEnt.Bounds.HasValue Then
                Dim bounds As Extents3d = acEnt.Bounds.Value
                ' Only the definition-space min and max corners are transformed by BlockTransform,
                ' and an axis-aligned rectangle is built from them. The first vertex is repeated
                ' as the fifth to close it.
                Dim transformedMaxPoint As Point3d = bounds.MaxPoint.TransformBy(InsBlkRef.BlockTransform)
                Dim transformedMinPoint As Point3d = bounds.MinPoint.TransformBy(InsBlkRef.BlockTransform)

                Dim BoundingPline = New Polyline()
                BoundingPline.AddVertexAt(0, New Point2d(transformedMinPoint.X, transformedMinPoint.Y), 0, 0, 0)
                BoundingPline.AddVertexAt(1, New Point2d(transformedMaxPoint.X, transformedMinPoint.Y), 0, 0, 0)
                BoundingPline.AddVertexAt(2, New Point2d(transformedMaxPoint.X, transformedMaxPoint.Y), 0, 0, 0)
                BoundingPline.AddVertexAt(3, New Point2d(transformedMinPoint.X, transformedMaxPoint.Y), 0, 0, 0)
                BoundingPline.AddVertexAt(4, New Point2d(transformedMinPoint.X, transformedMinPoint.Y), 0, 0, 0)
                If TypeOf acEnt Is BlockReference Then
                    Dim InnerblkRef As BlockReference = acEnt
                    Dim BlockName As String = ""
                    ' For a dynamic block, the name is taken from its dynamic definition record
                    ' rather than from the reference.
                    If (InnerblkRef.IsDynamicBlock) Then
                        Dim DynEffName As BlockTableRecord = acTrans.GetObject(InnerblkRef.DynamicBlockTableRecord, OpenMode.ForRead)
                        BlockName = DynEffName.Name
                    Else
                        BlockName = InnerblkRef.Name
                    End If
                    ' Nested PORT blocks are keyed with a PORT prefix so they can be told apart
                    ' from other entries, and they are collected in ExtPorts for the port-symbol
                    ' step below.
                    If BlockName.ToUpperInvariant.Equals("PORT") Then

                        ExtPorts.Add(InnerblkRef.ObjectId)
                        SymbolDict.Add("PORT" + acEnt.Handle.ToString, BoundingPline)
                        ' The flag is set at most once: by a port whose world position matches
                        ' either end of the connector within 0.01 and whose rectangle
                        ' LineIntersectsBox reports against the symbol's best-fit extents.
                        If Not IsConnectionPortOnBoundingBox Then
                            ExtBasePoint = InnerblkRef.Position.TransformBy(InsBlkRef.BlockTransform)
                            If ExtBasePoint.IsEqualTo(ConnectorLine.StartPoint, Tolerence) Or ExtBasePoint.IsEqualTo(ConnectorLine.EndPoint, Tolerence) Then
                                If LineIntersectsBox(InsBlkRef.GeometryExtentsBestFit, BoundingPline) Then
                                    IsConnectionPortOnBoundingBox = True
                                End If
                            End If
                        End If
                    Else
                        SymbolDict.Add(acEnt.Handle.ToString, BoundingPline)

                    End If

                ElseIf TypeOf acEnt Is Line Or TypeOf acEnt Is Polyline Then
                    ' Only the first line or polyline that yields a nonzero vector sets
                    ' PortLineVector, and its rectangle is replaced by the result of
                    ' GiveToleranceToPortLine. The transformed copy is a new in-memory entity used
                    ' only for this test, so it is disposed right away.
                    If Not IsPortLineVectorFound Then
                        Dim TransformedPortLine As Entity = CType(acEnt, Entity).GetTransformedCopy(InsBlkRef.BlockTransform)
                        PortLineVector = GetPortLineVector(TransformedPortLine, ConnectorLine)
                        TransformedPortLine.Dispose()
                        If Not PortLineVector.Equals(Vector3d.Zero) Then
                            IsPortLineVectorFound = True
                            BoundingPline = GiveToleranceToPortLine(PortLineVector, transformedMaxPoint, transformedMinPoint)
                        End If
                    End If
                    SymbolDict.Add(acEnt.Handle.ToString, BoundingPline)
                Else
                    SymbolDict.Add(acEnt.Handle.ToString, BoundingPline)
                End If
            End If
        Next
        ' For a port symbol, the vector is derived from the collected nested ports, and
        ' IsConnectionPortOnBoundingBox is forced to True whatever the loop found.
        If oSymProp.IsPortSymbol(InsBlkRef) Then
            GetPortLineVectorForExtPort(ExtPorts, acTrans, ConnectorLine, InsBlkRef, Tolerence, PortLineVector)
            IsConnectionPortOnBoundingBox = True
        End If
        Return SymbolDict
    End Function

End Class
