' Geometry and connection helpers for AutoCAD polylines and symbol block references.
' MyIntersection finds crossing points between the straight segments of two polylines.
' CanLineIntersectWith, with PointsIntersectsWith, is a cheap padded extents-overlap test that
' rules out pairs before any exact work is done. GetSingleConnectionInfo opens one open-close
' transaction and checks whether the ends of a polyline meet other polylines in the same owner. If
' either end is still free, it passes that same transaction to CheckForConnectionWithSymbol, which
' tests the ends against port sub-blocks of every symbol through temporary CreateBoundary
' rectangles and getConnectedSymbolPortID. The remaining functions select entities tagged with
' xdata, detect an active long transaction and read an ID from XML stored in xdata.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports ObdeVex.PublicFunctions
Imports Autodesk.AutoCAD.Runtime
Imports System.Data
Imports System.Linq
Imports Autodesk
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface

Partial Public Module PublicFunctions

    ''' <summary>
    ''' Appends to intptcol without clearing it, so anything the caller already put there is kept.
    ''' Each pair of consecutive vertices is treated as a straight segment; bulges are never read.
    ''' Every point found gets Z = 0. Because of the Exit For statements, each p1 segment adds at
    ''' most one point. A crossing at a vertex shared by two adjacent p1 segments can therefore be
    ''' added twice.
    ''' </summary>
    Public Sub MyIntersection(ByVal p1 As Polyline, ByVal p2 As Polyline, ByRef intptcol As Point3dCollection)

        Dim p3d As New Point3d
        ' A polyline with no vertices makes its loop run zero times, so nothing is added.
        Dim NoOfEntites1 As Integer = p1.NumberOfVertices
        Dim NoOfEntites2 As Integer = p2.NumberOfVertices

        For i As Integer = 0 To NoOfEntites1 - 1
            Dim l1p1 As Point3d = p1.GetPoint3dAt(i)
            Dim l1p2 As Point3d
            ' The last vertex is paired with EndPoint instead of wrapping back to vertex 0. When
            ' the two points coincide, the segment has zero length: the determinant below becomes
            ' 0 and the segment records nothing.
            If (i = NoOfEntites1 - 1) Then
                l1p2 = p1.EndPoint
            Else
                l1p2 = p1.GetPoint3dAt(i + 1)
            End If

            For j As Integer = 0 To NoOfEntites2 - 1
                Dim l2p1 As Point3d = p2.GetPoint3dAt(j)
                Dim l2p2 As Point3d
                If j = NoOfEntites2 - 1 Then
                    l2p2 = p2.EndPoint
                Else
                    l2p2 = p2.GetPoint3dAt(j + 1)
                End If

                'Exit if bounding boxes don't clash
                Dim l1maxx, l1minx, l2maxx, l2minx As Double
                If l1p1.X > l1p2.X Then l1maxx = l1p1.X Else l1maxx = l1p2.X
                If l2p1.X > l2p2.X Then l2maxx = l2p1.X Else l2maxx = l2p2.X
                If l1maxx < l2maxx Then l1maxx = l1maxx Else l1maxx = l2maxx
                If l1p1.X < l1p2.X Then l1minx = l1p1.X Else l1minx = l1p2.X
                If l2p1.X < l2p2.X Then l2minx = l2p1.X Else l2minx = l2p2.X
                If l1minx > l2minx Then l1minx = l1minx Else l1minx = l2minx

                Dim l1maxy, l1miny, l2maxy, l2miny As Double
                If l1p1.Y > l1p2.Y Then l1maxy = l1p1.Y Else l1maxy = l1p2.Y
                If l2p1.Y > l2p2.Y Then l2maxy = l2p1.Y Else l2maxy = l2p2.Y
                If l1maxy < l2maxy Then l1maxy = l1maxy Else l1maxy = l2maxy
                If l1p1.Y < l1p2.Y Then l1miny = l1p1.Y Else l1miny = l1p2.Y
                If l2p1.Y < l2p2.Y Then l2miny = l2p1.Y Else l2miny = l2p2.Y
                If l1miny > l2miny Then l1miny = l1miny Else l1miny = l2miny

                ' The empty branches mean "skip this pair". Rounding to 4 decimals lets ranges
                ' that touch within about 0.00005 still count as overlapping.
                If Math.Round(l1maxx, 4) < Math.Round(l1minx, 4) Then

                ElseIf Math.Round(l1maxy, 4) < Math.Round(l1miny, 4) Then

                Else

                    'Exit if lines actually don't clash
                    Dim lrs1, lrs2, lrs3 As Double
                    ' Intersection of the two infinite lines by the determinant formula: ptx =
                    ' lrs1/lrs3 and pty = lrs2/lrs3. Example: seg1 (0,0)-(4,4) and seg2
                    ' (0,4)-(4,0) give lrs1 = -64, lrs2 = -64 and lrs3 = -32, so the point is
                    ' (2,2).
                    lrs1 = ((l1p1.X * l1p2.Y - l1p1.Y * l1p2.X) * (l2p1.X - l2p2.X) - (l2p1.X * l2p2.Y - l2p2.X * l2p1.Y) * (l1p1.X - l1p2.X))
                    lrs2 = ((l1p1.X * l1p2.Y - l1p1.Y * l1p2.X) * (l2p1.Y - l2p2.Y) - (l2p1.X * l2p2.Y - l2p2.X * l2p1.Y) * (l1p1.Y - l1p2.Y))
                    lrs3 = ((l1p1.X - l1p2.X) * (l2p1.Y - l2p2.Y) - (l2p1.X - l2p2.X) * (l1p1.Y - l1p2.Y))

                    Dim ptx, pty As Double
                    ' lrs3 is 0 for parallel or zero-length segments. Double division then yields
                    ' infinity or NaN rather than an exception, and every comparison that follows
                    ' fails, so nothing is recorded for that pair.
                    ptx = lrs1 / lrs3
                    pty = lrs2 / lrs3

                    ' Compares coordinates with a 0.01 tolerance, so a crossing at this
                    ' segment end is recorded before the range checks below.
                    If Math.Abs(ptx - l1p1.X) <= 0.01 Then
                        If Math.Abs(pty - l1p1.Y) <= 0.01 Then
                            p3d = New Point3d(ptx, pty, 0)
                            intptcol.Add(p3d)
                            ' Exit For leaves only the inner j loop. Once a point is recorded, the
                            ' remaining p2 segments are not tested against this p1 segment. A hit
                            ' within 0.01 of an endpoint is accepted on the bounding-box test
                            ' alone.
                            Exit For 'If intersection point one point then exit
                        End If
                    End If

                    If Math.Abs(ptx - l1p2.X) <= 0.01 Then
                        If Math.Abs(pty - l1p2.Y) <= 0.01 Then
                            p3d = New Point3d(ptx, pty, 0)
                            intptcol.Add(p3d)
                            Exit For  'If intersection point one point then exit
                        End If
                    End If

                    ' The same endpoint test, applied to the ends of the p2 segment.
                    If Math.Abs(ptx - l2p1.X) <= 0.01 Then
                        If Math.Abs(pty - l2p1.Y) <= 0.01 Then
                            p3d = New Point3d(ptx, pty, 0)
                            intptcol.Add(p3d)
                            Exit For 'If intersection point one point then exit
                        End If
                    End If

                    If Math.Abs(ptx - l2p2.X) <= 0.01 Then
                        If Math.Abs(pty - l2p2.Y) <= 0.01 Then
                            p3d = New Point3d(ptx, pty, 0)
                            intptcol.Add(p3d)
                            Exit For ' If intersection point one point then exit
                        End If
                    End If

                    ' Continue For moves on to the next p2 segment. The computed point must fall
                    ' inside the p1 segment's Y range, compared at 2 decimals.
                    If Math.Round(pty, 2) < Math.Round(Math.Min(l1p1.Y, l1p2.Y), 2) OrElse Math.Round(pty, 2) > Math.Round(Math.Max(l1p1.Y, l1p2.Y), 2) Then Continue For
                    'check all possibilities
                    If Math.Round(l1p1.X, 2) <= Math.Round(ptx, 2) Then
                        If Math.Round(ptx, 2) <= Math.Round(l1p2.X, 2) Then
                            If Math.Round(l2p1.X, 2) <= Math.Round(ptx, 2) Then
                                If Math.Round(l2p1.Y, 2) <= Math.Round(pty, 2) Then
                                    If Math.Round(ptx, 2) <= Math.Round(l2p2.X, 2) Then
                                        If Math.Round(pty, 2) <= Math.Round(l2p2.Y, 2) Then
                                            p3d = New Point3d(ptx, pty, 0)
                                            intptcol.Add(p3d)
                                            Exit For ' If intersection point one point then exit
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Math.Round(l1p1.X, 2) <= Math.Round(ptx, 2) Then
                        If Math.Round(ptx, 2) <= Math.Round(l1p2.X, 2) Then
                            If Math.Round(l2p1.X, 2) <= Math.Round(ptx, 2) Then
                                If Math.Round(ptx, 2) <= Math.Round(l2p2.X, 2) Then
                                    If Math.Round(l2p2.Y, 2) <= Math.Round(pty, 2) Then
                                        If Math.Round(pty, 2) <= Math.Round(l2p1.Y, 2) Then
                                            p3d = New Point3d(ptx, pty, 0)
                                            intptcol.Add(p3d)
                                            Exit For ' If intersection point one point then exit
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Math.Round(l1p1.X, 2) <= Math.Round(ptx, 2) Then
                        If Math.Round(ptx, 2) <= Math.Round(l1p2.X, 2) Then
                            If Math.Round(l2p2.X, 2) <= Math.Round(ptx, 2) Then
                                If Math.Round(pty, 2) <= Math.Round(l2p2.Y, 2) Then
                                    If Math.Round(ptx, 2) <= Math.Round(l2p1.X, 2) Then
                                        If Math.Round(l2p1.Y, 2) <= Math.Round(pty, 2) Then
                                            p3d = New Point3d(ptx, pty, 0)
                                            intptcol.Add(p3d)
                                            Exit For ' If intersection point one point then exit
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Math.Round(l1p1.X, 2) <= Math.Round(ptx, 2) Then
                        If Math.Round(ptx, 2) <= Math.Round(l1p2.X, 2) Then
                            If Math.Round(l2p2.X, 2) <= Math.Round(ptx, 2) Then
                                If Math.Round(l2p2.Y, 2) <= Math.Round(pty, 2) Then
                                    If Math.Round(ptx, 2) <= Math.Round(l2p1.X, 2) Then
                                        If Math.Round(pty, 2) <= Math.Round(l2p1.Y, 2) Then
                                            p3d = New Point3d(ptx, pty, 0)
                                            intptcol.Add(p3d)
                                            Exit For ' If intersection point one point then exit
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If


                    ' From here to the end, the blocks handle a p1 segment whose X decreases from
                    ' l1p1 to l1p2.
                    If Math.Round(l1p2.X, 2) <= Math.Round(ptx, 2) Then
                        If Math.Round(ptx, 2) <= Math.Round(l1p1.X, 2) Then
                            If Math.Round(l2p1.X, 2) <= Math.Round(ptx, 2) Then
                                If Math.Round(ptx, 2) <= Math.Round(l2p2.X, 2) Then
                                    If Math.Round(l2p2.Y, 2) <= Math.Round(pty, 2) Then
                                        If Math.Round(pty, 2) <= Math.Round(l2p1.Y, 2) Then
                                            p3d = New Point3d(ptx, pty, 0)
                                            intptcol.Add(p3d)
                                            Exit For ' If intersection point one point then exit
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If


                    If Math.Round(l1p2.X, 2) <= Math.Round(ptx, 2) Then
                        If Math.Round(ptx, 2) <= Math.Round(l1p1.X, 2) Then
                            If Math.Round(l2p1.X, 2) <= Math.Round(ptx, 2) Then
                                If Math.Round(ptx, 2) <= Math.Round(l2p2.X, 2) Then
                                    If Math.Round(l2p1.Y, 2) <= Math.Round(pty, 2) Then
                                        If Math.Round(pty, 2) <= Math.Round(l2p2.Y, 2) Then
                                            p3d = New Point3d(ptx, pty, 0)
                                            intptcol.Add(p3d)
                                            Exit For ' If intersection point one point then exit
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Math.Round(l1p2.X, 2) <= Math.Round(ptx, 2) Then
                        If Math.Round(ptx, 2) <= Math.Round(l1p1.X, 2) Then
                            If Math.Round(l2p2.X, 2) <= Math.Round(ptx, 2) Then
                                If Math.Round(ptx, 2) <= Math.Round(l2p1.X, 2) Then
                                    If Math.Round(l2p2.Y, 2) <= Math.Round(pty, 2) Then
                                        If Math.Round(pty, 2) <= Math.Round(l2p1.Y, 2) Then
                                            p3d = New Point3d(ptx, pty, 0)
                                            intptcol.Add(p3d)
                                            Exit For ' If intersection point one point then exit
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Math.Round(l1p2.X, 2) <= Math.Round(ptx, 2) Then
                        If Math.Round(ptx, 2) <= Math.Round(l1p1.X, 2) Then
                            If Math.Round(l2p2.X, 2) <= Math.Round(ptx, 2) Then
                                If Math.Round(ptx, 2) <= Math.Round(l2p1.X, 2) Then
                                    If Math.Round(l2p1.Y, 2) <= Math.Round(pty, 2) Then
                                        If Math.Round(pty, 2) <= Math.Round(l2p2.Y, 2) Then
                                            p3d = New Point3d(ptx, pty, 0)
                                            intptcol.Add(p3d)
                                            Exit For ' If intersection point one point then exit
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Compares the whole-polyline extents only, never the individual segments, and drops Z. It
    ''' builds just the corners PointsIntersectsWith reads: the minimum corner, the max-X/min-Y
    ''' corner and the min-X/max-Y corner.
    ''' </summary>
    Public Function CanLineIntersectWith(Line1 As Polyline, Line2 As Polyline, Optional ByVal Tolerance As Double = 0.05) As Boolean
        Dim Line1Max As Point3d = Line1.GeometricExtents.MaxPoint
        Dim Line1Min As Point3d = Line1.GeometricExtents.MinPoint
        Dim P3 As New Point3d(Line1Min.X, Line1Min.Y, 0)
        Dim P1 As New Point3d(Line1Max.X, Line1Min.Y, 0)
        Dim P2 As New Point3d(Line1Min.X, Line1Max.Y, 0)

        Dim Line2Max As Point3d = Line2.GeometricExtents.MaxPoint
        Dim Line2Min As Point3d = Line2.GeometricExtents.MinPoint
        Dim P6 As New Point3d(Line2Min.X, Line2Min.Y, 0)
        Dim P4 As New Point3d(Line2Max.X, Line2Min.Y, 0)
        Dim P5 As New Point3d(Line2Min.X, Line2Max.Y, 0)

        Return PointsIntersectsWith(P3, P1, P2, P6, P4, P5, Tolerance)
    End Function

    ''' <summary>
    ''' Returns True when the check ran to completion, whether or not a connection was found; the
    ''' actual results are in the two ByRef flags. It returns False for an empty collection or on
    ''' any exception.
    ''' </summary>
    Public Function GetSingleConnectionInfo(acPline As Polyline, ConnectionsCollection As ObjectIdCollection, ByRef isStartConnected As Boolean, ByRef isEndConnected As Boolean) As Boolean

        ' With an empty collection the flags are not reset, so they keep whatever values the
        ' caller passed in.
        If ConnectionsCollection.Count > 0 Then
            isEndConnected = False
            isStartConnected = False
            acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

            Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction
                Try
                    For Each id As ObjectId In ConnectionsCollection
                        If id.IsErased = False Then
                            ' Every id must be a Polyline. Any other type throws into the Catch,
                            ' which aborts the transaction and returns False.
                            Dim acPline1 As Polyline = acTrans.GetObject(id, OpenMode.ForRead)
                            ' Only polylines with the same owner block record as acPline are
                            ' compared.
                            If acPline1.BlockId.Equals(acPline.BlockId) Then
                                If CanLineIntersectWith(acPline, acPline1) Then
                                    Dim intptcol As New Point3dCollection
                                    IntersectWith(acPline, acPline1, intptcol)
                                    If intptcol.Count > 0 Then
                                        For Each ip As Point3d In intptcol
                                            ' An end counts as connected when an intersection lies
                                            ' within 0.01 of it but is not equal (IsEqualTo
                                            ' default tolerance) to the other polyline's start or
                                            ' end. So meeting the middle of another line counts,
                                            ' while two ends meeting does not. The start is tested
                                            ' first, so a point near both ends sets only
                                            ' isStartConnected.
                                            If acPline.StartPoint.DistanceTo(ip) <= 0.01 And Not acPline1.StartPoint.IsEqualTo(ip) And Not acPline1.EndPoint.IsEqualTo(ip) Then
                                                isStartConnected = True
                                            ElseIf acPline.EndPoint.DistanceTo(ip) <= 0.01 And Not acPline1.StartPoint.IsEqualTo(ip) And Not acPline1.EndPoint.IsEqualTo(ip) Then
                                                isEndConnected = True
                                            End If

                                        Next
                                    End If
                                End If
                                acPline1.Dispose()
                            End If
                        End If
                    Next

                    'check for any connection with symbol port
                    If isEndConnected = False Or isStartConnected = False Then
                        CheckForConnectionWithSymbol(acPline, acTrans, isStartConnected, isEndConnected)
                    End If
                    acTrans.Commit()
                Catch ex As System.Exception
                    ' On failure the flags may already be partly set even though False is
                    ' returned.
                    acTrans.Abort()
                    Return False
                End Try


            End Using
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the caller's transaction and neither commits nor aborts it. It only ever sets flags to
    ''' True, and stops scanning symbols once both ends are connected.
    ''' </summary>
    Public Sub CheckForConnectionWithSymbol(acPline As Polyline, acTrans As Transaction, ByRef isStartConnected As Boolean, ByRef isEndConnected As Boolean)
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acSSymbols As ObjectIdCollection = SelectAllSymbols(acDocument)
        For Each id As ObjectId In acSSymbols

            If id.IsErased = False Then
                Dim objBlkRef As BlockReference = acTrans.GetObject(id, OpenMode.ForRead)
                Dim acPlineBound As Polyline = CreateBoundary(objBlkRef.GeometricExtents)

                If CanLineIntersectWith(acPlineBound, acPline) Then
                    Dim StartPointPortID As New ObjectId
                    Dim EndPointPortID As New ObjectId
                    Dim StartPointPortType, EndPointPortType As String
                    ' A non-null port ID from this call means that end lies on a port of this
                    ' symbol.
                    If getConnectedSymbolPortID(acTrans, acPline, objBlkRef, StartPointPortID, EndPointPortID, StartPointPortType, EndPointPortType) Then
                        If StartPointPortID.IsNull = False Then
                            isStartConnected = True
                        End If
                        If EndPointPortID.IsNull = False Then
                            isEndConnected = True
                        End If
                    End If

                End If
                acPlineBound.Dispose()
                objBlkRef.Dispose()
            End If
            If isEndConnected = True And isStartConnected = True Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Searches the nested references inside blkRef's definition for port blocks. A port within Tol
    ''' of the polyline's start sets StartPointPortID and StartType; one within Tol of its end sets
    ''' EndPointPortID and EndType. Returns True if any port matched either end.
    ''' </summary>
    Private Function getConnectedSymbolPortID(acTrans As Transaction, AcPline As Polyline, blkRef As BlockReference,
                                              ByRef StartPointPortID As ObjectId, ByRef EndPointPortID As ObjectId, ByRef StartType As String, ByRef EndType As String) As Boolean
        ' The polyline's ends are taken as its first and last vertices.
        Dim startPoint As Point3d = AcPline.GetPoint3dAt(0)
        Dim endPoint As Point3d = AcPline.GetPoint3dAt(AcPline.NumberOfVertices - 1)

        Dim blockTableRecord As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForWrite)
        Dim IsConnected As Boolean = False
        Dim name As String = ""
        For Each id As ObjectId In blockTableRecord
            Dim ent As DBObject = acTrans.GetObject(id, OpenMode.ForRead)
            If TypeOf ent Is BlockReference Then
                Dim subBlkRef As BlockReference = ent

                ' A dynamic block reference is named after its dynamic definition record, so
                ' variants of the same port block still match the name check.
                If subBlkRef.IsDynamicBlock Then
                    Dim subDynamicRef As BlockTableRecord = acTrans.GetObject(subBlkRef.DynamicBlockTableRecord, OpenMode.ForRead)
                    name = subDynamicRef.Name
                Else
                    name = subBlkRef.Name
                End If
                ' The name is compared after upper-casing, so only an upper-case
                ' SymbolPortBlockName can ever match.
                If name.ToUpperInvariant = SymbolPortBlockName Then
                    ' Converts the port insertion point from block-definition coordinates into the
                    ' drawing's coordinates, where the polyline vertices live.
                    Dim myPort As Point3d = subBlkRef.Position.TransformBy(blkRef.BlockTransform)
                    Dim boundary As Extents3d = subBlkRef.GeometryExtentsBestFit()
                    ' Tol is the port's extents width in definition units times the symbol's X
                    ' scale. Example: a port 2 units wide in a symbol scaled 0.5 gives Tol = 1, so
                    ' an end 0.8 away matches.
                    Dim Tol As Double = (boundary.MaxPoint.X - boundary.MinPoint.X) * blkRef.ScaleFactors.Coordinate(0)

                    ' The start is tested before the end. A later matching port overwrites the ID
                    ' set by an earlier one.
                    If myPort.DistanceTo(startPoint) < Tol Then
                        StartPointPortID = subBlkRef.ObjectId
                        IsConnected = True
                    ElseIf myPort.DistanceTo(endPoint) < Tol Then
                        EndPointPortID = subBlkRef.ObjectId
                        IsConnected = True
                    End If
                    ' Only the first PORT_TYPE attribute of each port is read. It uses the same
                    ' distance tests as the IDs, so each type lines up with the end its port
                    ' matched.
                    For Each attID As ObjectId In subBlkRef.AttributeCollection
                        Dim attref As AttributeReference = acTrans.GetObject(attID, OpenMode.ForRead)
                        If attref.Tag.ToUpperInvariant = "PORT_TYPE" Then
                            If myPort.DistanceTo(startPoint) < Tol Then
                                StartType = attref.TextString
                            ElseIf myPort.DistanceTo(endPoint) < Tol Then
                                EndType = attref.TextString
                            End If
                            Exit For
                        End If
                    Next

                End If
                subBlkRef.Dispose()
            End If
            ent.Dispose()
        Next
        Return IsConnected
    End Function

    ''' <summary>
    ''' Returns a new closed rectangle, traced counter-clockwise from the minimum corner, that is
    ''' not in any database; the caller owns it and must dispose it. Z values of the extents are
    ''' ignored.
    ''' </summary>
    Public Function CreateBoundary(Extents As Extents3d) As Polyline
        Dim acPolyline As New Polyline()

        acPolyline.SetDatabaseDefaults()

        acPolyline.AddVertexAt(0, New Point2d(Extents.MinPoint.X, Extents.MinPoint.Y), 0, 0, 0)

        acPolyline.AddVertexAt(1, New Point2d(Extents.MaxPoint.X, Extents.MinPoint.Y), 0, 0, 0)

        acPolyline.AddVertexAt(2, New Point2d(Extents.MaxPoint.X, Extents.MaxPoint.Y), 0, 0, 0)

        acPolyline.AddVertexAt(3, New Point2d(Extents.MinPoint.X, Extents.MaxPoint.Y), 0, 0, 0)
        ' Closing the polyline adds the fourth side, from the last vertex back to the first.
        acPolyline.Closed = True
        Return acPolyline
    End Function

    ''' <summary>
    ''' Axis-aligned box overlap, where each box is given by its minimum corner, its max-X/min-Y
    ''' corner and its min-X/max-Y corner. Each comparison is padded by oTolerance. Example: X
    ''' ranges 0..10 and 10.03..20 overlap with the default 0.05, because 10.03 &lt; 10.05.
    ''' </summary>
    Public Function PointsIntersectsWith(ByVal Boundry1Pt As Point3d, ByVal Boundry1Pt1 As Point3d,
                                         ByVal Boundry1Pt2 As Point3d,
                                         ByVal Boundry2Pt As Point3d, ByVal Boundry2Pt1 As Point3d, ByVal Boundry2Pt2 As Point3d, Optional ByVal oTolerance As Double = 0.05) As Boolean
        Return (Boundry1Pt.X < Boundry2Pt1.X + oTolerance AndAlso
           Boundry2Pt.X < Boundry1Pt1.X + oTolerance AndAlso
           Boundry1Pt.Y < Boundry2Pt2.Y + oTolerance AndAlso
           Boundry2Pt.Y < Boundry1Pt2.Y + oTolerance)
    End Function

    ''' <summary>
    ''' Returns the IDs of every entity that carries xdata under the application name in the filter.
    ''' It returns an empty collection when the selection fails or finds nothing.
    ''' </summary>
    Public Function SelectAllHyDrawEnvelopes(ByVal acDoc As Autodesk.AutoCAD.ApplicationServices.Document) As ObjectIdCollection

        Dim acSSPrompt As PromptSelectionResult
        Dim acSSet As SelectionSet
        Dim acObjectIdArray() As ObjectId
        Dim acObjectIds As New ObjectIdCollection


        Dim aTyp(0) As TypedValue
        aTyp.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawEnv"), 0)
        Dim filter As New SelectionFilter(aTyp)


        acSSPrompt = acDoc.Editor.SelectAll(filter)
        acSSet = acSSPrompt.Value
        If acSSPrompt.Status = PromptStatus.OK Then

            acSSet = acSSPrompt.Value

            If Not acSSet Is Nothing Then
                acObjectIdArray = acSSet.GetObjectIds()

                If acObjectIdArray.Count > 0 Then
                    ' Each ID is opened again before it is collected. If any open fails, the
                    ' transaction aborts and only the IDs gathered so far are returned.
                    Using trans As Transaction = acDoc.Database.TransactionManager.StartTransaction()
                        Try
                            For Each obj As ObjectId In acObjectIdArray
                                Dim acDBObject As DBObject = trans.GetObject(obj, OpenMode.ForRead)
                                acObjectIds.Add(acDBObject.ObjectId)
                                acDBObject.Dispose()
                            Next
                            trans.Commit()
                        Catch ex As System.Exception
                            trans.Abort()
                        End Try


                    End Using
                End If

            End If
        End If

        Return acObjectIds

    End Function
    Public Function IsRefEditMode(ByVal acDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

        Dim oblockID As ObjectId
        ' A long transaction in progress for the document gives a non-null ID here; with none
        ' active the result is ObjectId.Null and the function returns False.
        oblockID = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(acDoc)
        If oblockID <> ObjectId.Null Then
            Return True

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' No As clause is given, so the return type is Object. The function returns the SymbolID text
    ''' from XML stored in binary xdata under "ComponentHandleStr", or String.Empty when none is
    ''' found.
    ''' </summary>
    Public Function oEntOriginalHandle(oEnt As Entity)
        Dim resBufHandle As ResultBuffer

        resBufHandle = oEnt.GetXDataForApplication("ComponentHandleStr")
        If Not resBufHandle Is Nothing Then
            Dim iXdataList As ResultBufferEnumerator = resBufHandle.GetEnumerator()
            Do While iXdataList.MoveNext()
                Dim myXdataValue As TypedValue = iXdataList.Current

                Try
                    ' Only binary-chunk items are decoded; the other xdata items are skipped.
                    If myXdataValue.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                        Dim StyleDescription As String = ByteArrayToStr(myXdataValue.Value)
                        Dim doc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(StyleDescription)

                        ' A document without a SymbolID element makes ElementAtOrDefault return
                        ' Nothing and .Value throw. That exception, like a parse error, is
                        ' swallowed by the Catch, and the loop moves on to the next xdata item.
                        Return doc.Descendants("SymbolID").ElementAtOrDefault(0).Value
                    End If
                Catch ex As System.Exception

                End Try

            Loop
        End If
        ' Reached when there is no xdata for that application or no chunk yields a SymbolID.
        Return String.Empty
    End Function

End Module
