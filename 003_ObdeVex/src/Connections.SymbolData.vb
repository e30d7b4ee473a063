' Finds which symbol ports the ends of a connection polyline touch, tests connection geometry
' against symbol bounding rectangles, and gathers related connections for selection. Rectangles
' are built from extents as closed four-vertex polylines and tested with AutoCAD's IntersectWith
' or the PublicFunctions helpers. getConnectedSymbolPortID walks a symbol's block definition,
' matches PORT blocks against the polyline's first and last vertex, and hands nested valid symbols
' to IterateSubsystem, which searches one level deeper. Results come back through ByRef arguments.
' The three selection methods scan the shared ConnectionsCollection and add matching connection
' IDs to an ObjectIdCollection inside an OpenCloseTransaction.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports ZalviNex_PID.ClsObjectsManager
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.Windows.Data
Imports System.Reflection.Emit
Imports System.Diagnostics.Eventing
Imports System.Windows.Forms
Partial Public Class Connections
    ''' <summary>
    ''' Pairs a symbol's ObjectId with a rectangular boundary polyline built from its extents and a
    ''' scale factor, so connection lines can be tested against the rectangle rather than the
    ''' symbol's own geometry.
    ''' </summary>
    Private Class SymbolData
        Private mvarObjectID As ObjectId
        Public Property ObjectId As ObjectId
            Get
                Return mvarObjectID
            End Get
            Set(ByVal value As ObjectId)
                mvarObjectID = value
            End Set
        End Property

        ''' <summary>
        ''' Owned by this instance and never added to a database; UpdateBoundary disposes the
        ''' previous rectangle before replacing it.
        ''' </summary>
        Private mvarBoundary As Polyline
        ReadOnly Property Boundary As Polyline
            Get
                Return mvarBoundary
            End Get
        End Property

        ''' <summary>
        ''' Defaults to 1 but is always overwritten by the constructor.
        ''' </summary>
        Private mvarScaleFactor As Double = 1
        ReadOnly Property ScaleFactor As Double
            Get
                Return mvarScaleFactor
            End Get
        End Property

        Public Sub New(ByVal SymbolID As ObjectId, ByVal Extents As Extents3d, ByVal scaleFactor As Double)
            mvarObjectID = SymbolID
            ' The boundary is built before the scale is stored, and UpdateBoundary does not read
            ' the scale, so the order of these two steps does not matter.
            UpdateBoundary(Extents)
            mvarScaleFactor = scaleFactor
        End Sub

        ''' <summary>
        ''' Builds a closed counter-clockwise rectangle in the XY plane from the extents' min and
        ''' max corners, ignoring Z. For example, extents (0,0)-(4,2) give the vertices (0,0),
        ''' (4,0), (4,2) and (0,2).
        ''' </summary>
        Public Sub UpdateBoundary(ByVal Extents As Extents3d)
            ' Disposing the old rectangle first keeps repeated calls from leaving unreferenced
            ' polylines undisposed.
            If mvarBoundary IsNot Nothing Then mvarBoundary.Dispose()
            mvarBoundary = New Polyline
            mvarBoundary.SetDatabaseDefaults()
            mvarBoundary.AddVertexAt(0, New Point2d(Extents.MinPoint.X, Extents.MinPoint.Y), 0, 0, 0)
            mvarBoundary.AddVertexAt(1, New Point2d(Extents.MaxPoint.X, Extents.MinPoint.Y), 0, 0, 0)
            mvarBoundary.AddVertexAt(2, New Point2d(Extents.MaxPoint.X, Extents.MaxPoint.Y), 0, 0, 0)
            mvarBoundary.AddVertexAt(3, New Point2d(Extents.MinPoint.X, Extents.MaxPoint.Y), 0, 0, 0)
            mvarBoundary.Closed = True
        End Sub
        ''' <summary>
        ''' Tests every segment of the first polyline against every segment of the second and passes
        ''' each pair of flattened segments to PublicFunctions.IntersectWith_seg with the shared
        ''' point collection. Bulges are ignored, so arcs are treated as straight chords. This
        ''' overload does not use the stored Boundary.
        ''' </summary>
        Public Sub IntersectWith(ByVal oPolyLine1 As Polyline, ByVal oPolyLine2 As Polyline, ByRef oPointColl As Point3dCollection)
            Dim ptStart1 As Point3d
            Dim ptStart2 As Point3d
            Dim ptEnd1 As Point3d
            Dim ptEnd2 As Point3d
            ' Any intersection points come out flattened to Z = 0.
            ' Segments between consecutive vertices are tested, plus a closed polyline's closing
            ' segment.
            For i As Integer = 0 To If(oPolyLine1.Closed, oPolyLine1.NumberOfVertices - 1, oPolyLine1.NumberOfVertices - 2)
                ptStart1 = New Point3d(oPolyLine1.GetPoint3dAt(i).X, oPolyLine1.GetPoint3dAt(i).Y, 0.0)
                ' The Mod wraps the closing segment's end back to vertex 0. On an open polyline
                ' the loop stops at NumberOfVertices - 2, so i + 1 never wraps, and a polyline
                ' with fewer than two vertices produces no segments.
                ptEnd1 = New Point3d(oPolyLine1.GetPoint3dAt((i + 1) Mod oPolyLine1.NumberOfVertices).X, oPolyLine1.GetPoint3dAt((i + 1) Mod oPolyLine1.NumberOfVertices).Y, 0.0)
                For k As Integer = 0 To If(oPolyLine2.Closed, oPolyLine2.NumberOfVertices - 1, oPolyLine2.NumberOfVertices - 2)
                    ptStart2 = New Point3d(oPolyLine2.GetPoint3dAt(k).X, oPolyLine2.GetPoint3dAt(k).Y, 0.0)
                    ptEnd2 = New Point3d(oPolyLine2.GetPoint3dAt((k + 1) Mod oPolyLine2.NumberOfVertices).X, oPolyLine2.GetPoint3dAt((k + 1) Mod oPolyLine2.NumberOfVertices).Y, 0.0)
                    PublicFunctions.IntersectWith_seg(ptStart1, ptEnd1, ptStart2, ptEnd2, oPointColl)
                Next
            Next
        End Sub
        ''' <summary>
        ''' Tests the stored boundary rectangle against the given polyline through
        ''' PublicFunctions.CanLineIntersectWith with a fixed tolerance of 0.05, and returns that
        ''' helper's answer unchanged.
        ''' </summary>
        Public Function IntersectWith(ByVal acPline As Polyline) As Boolean
            If PublicFunctions.CanLineIntersectWith(mvarBoundary, acPline, 0.05) Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class
    ''' <summary>
    ''' Returns True when segment P1-P2 crosses the box outline at least twice, and leaves the
    ''' crossing points in oPointsCol. A box whose min and max corners coincide returns False
    ''' without touching the collection.
    ''' </summary>
    Private Function LineIntersectsBox(ByVal Box As Extents3d, ByVal P1 As Point3d, ByVal P2 As Point3d, ByRef oPointsCol As Point3dCollection) As Boolean
        If Box.MaxPoint.IsEqualTo(Box.MinPoint) Then Return False
        Dim RectanglePline As Polyline = New Polyline
        RectanglePline.SetDatabaseDefaults()
        RectanglePline.AddVertexAt(0, New Point2d(Box.MinPoint.X, Box.MinPoint.Y), 0, 0, 0)
        RectanglePline.AddVertexAt(1, New Point2d(Box.MaxPoint.X, Box.MinPoint.Y), 0, 0, 0)
        ' Each insert at index 1 pushes earlier vertices back, so the final order is (min,min),
        ' (minX,maxY), (max,max), (maxX,minY). This is the same rectangle wound clockwise, which
        ' does not change the intersection points.
        RectanglePline.AddVertexAt(1, New Point2d(Box.MaxPoint.X, Box.MaxPoint.Y), 0, 0, 0)
        RectanglePline.AddVertexAt(1, New Point2d(Box.MinPoint.X, Box.MaxPoint.Y), 0, 0, 0)
        RectanglePline.Closed = True
        Dim ConnectionLine As Line = New Line(P1, P2)
        Dim Results As Boolean = False
        ' The temporary line and rectangle are disposed after the test because neither is ever
        ' added to the database.
        Results = CheckIntersection(ConnectionLine, RectanglePline, oPointsCol)
        ConnectionLine.Dispose()
        RectanglePline.Dispose()
        Return Results
    End Function

    ''' <summary>
    ''' Appends every real crossing of L1 and L2 to oPointsCol and returns True only when the
    ''' collection then holds two or more points. A segment entering the box and ending inside it
    ''' gives one point and returns False, while one passing clean through gives two.
    ''' </summary>
    Private Function CheckIntersection(ByVal L1 As Entity, ByVal L2 As Entity, ByRef oPointsCol As Point3dCollection) As Boolean
        Dim Tran As IntPtr = IntPtr.Zero
        L1.IntersectWith(L2, Intersect.OnBothOperands, oPointsCol, Tran, Tran)
        ' The count includes any points already in oPointsCol on entry, so a caller reusing the
        ' collection can get True from a single new crossing.
        If oPointsCol.Count > 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False for a Nothing operand; otherwise returns True on any intersection, using a
    ''' fresh collection that is thrown away.
    ''' </summary>
    Private Function CheckIntersection(ByVal L1 As Entity, ByVal L2 As Entity) As Boolean
        If L1 Is Nothing Then Return False
        If L2 Is Nothing Then Return False
        Dim oPointsCol As Point3dCollection = New Point3dCollection
        Dim Tran As IntPtr = IntPtr.Zero
        L1.IntersectWith(L2, Intersect.OnBothOperands, oPointsCol, Tran, Tran)
        If oPointsCol.Count > 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Decides whether acPline passes through the extents rectangle rather than merely ending on
    ''' it. No crossing returns False and two or more return True. With exactly one crossing, the
    ''' result is True only if that point lies farther than Clearance from ContPoint, so a line that
    ''' touches the box only at its own connection point is not counted.
    ''' </summary>
    Private Function LinePassingThrough(ByVal Extents As Extents3d, ByVal acPline As Polyline, ByVal ContPoint As Point3d) As Boolean
        Dim RectanglePline As Polyline = New Polyline
        RectanglePline.SetDatabaseDefaults()
        RectanglePline.AddVertexAt(0, New Point2d(Extents.MinPoint.X, Extents.MinPoint.Y), 0, 0, 0)
        RectanglePline.AddVertexAt(1, New Point2d(Extents.MaxPoint.X, Extents.MinPoint.Y), 0, 0, 0)
        RectanglePline.AddVertexAt(2, New Point2d(Extents.MaxPoint.X, Extents.MaxPoint.Y), 0, 0, 0)
        RectanglePline.AddVertexAt(3, New Point2d(Extents.MinPoint.X, Extents.MaxPoint.Y), 0, 0, 0)
        RectanglePline.Closed = True
        Dim oPointsCol As Point3dCollection = New Point3dCollection
        Dim Tran As IntPtr = IntPtr.Zero
        RectanglePline.IntersectWith(acPline, Intersect.OnBothOperands, oPointsCol, Tran, Tran)
        RectanglePline.Dispose()
        If oPointsCol.Count > 0 Then
            If oPointsCol.Count > 1 Then
                Return True
            End If
            If ContPoint.DistanceTo(oPointsCol(0)) > Clearance Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns True if either end of the polyline lies within a PORT block inside blkRef's
    ''' definition. It fills the start and end port IDs, plus the PORT_TYPE, FREE2 and FREE1
    ''' attribute texts of directly nested ports. Later matching ports overwrite earlier ones, and
    ''' outputs with no match are left as the caller passed them.
    ''' </summary>
    Private Function getConnectedSymbolPortID(ByVal acTrans As Transaction, ByVal AcPline As Polyline, _
                                              ByVal blkRef As BlockReference, _
                                              ByVal isSubsystem As Boolean, _
                                              ByRef StartPointPortID As ObjectId, _
                                              ByRef EndPointPortID As ObjectId, _
                                              ByRef StSymbolPortType As String, _
                                              ByRef StPortConnectionType As String, ByRef StConnectionAppType As String, _
                                              ByRef EndSymbolPortType As String, _
                                              ByRef EndPortConnectionType As String, ByRef EndConnectionAppType As String, _
                                              Optional ByRef StartPointPortChildBlkRefId As ObjectId = Nothing, _
                                              Optional ByRef EndPointPortChildBlkRefId As ObjectId = Nothing) As Boolean

        ' Outside subsystem mode, the symbol and the polyline must be owned by the same block (the
        ' same space), otherwise the method returns False at once.
        If Not isSubsystem Then
            If blkRef.BlockId = AcPline.BlockId Then
            Else
                Return False
            End If
        End If

        ' Only the first and last vertices are matched, so intermediate vertices never connect to
        ' a port.
        Dim PlineStartPoint As Point3d = AcPline.GetPoint3dAt(0)
        Dim PlineEndPoint As Point3d = AcPline.GetPoint3dAt(AcPline.NumberOfVertices - 1)

        Dim BlkTabelRec As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)
        Dim blnConnected As Boolean = False
        Dim blockEnum As BlockTableRecordEnumerator = BlkTabelRec.GetEnumerator()
        Dim strBlockName As String = ""

        While blockEnum.MoveNext
            Dim ObjDbObject As DBObject = acTrans.GetObject(blockEnum.Current, OpenMode.ForRead)

            If TypeOf ObjDbObject Is BlockReference Then

                Dim BlockReffer As BlockReference = ObjDbObject

                ' Dynamic blocks are named from their dynamic block record, so an anonymous
                ' variant still resolves to its base name, for example "PORT".
                If BlockReffer.IsDynamicBlock Then
                    Dim dynamicBlock As BlockTableRecord = acTrans.GetObject(BlockReffer.DynamicBlockTableRecord, OpenMode.ForRead)
                    strBlockName = dynamicBlock.Name
                Else
                    strBlockName = BlockReffer.Name
                End If
                ''End of Block testing part
                If PublicFunctions.IsValidSymbol(BlockReffer) Then
                    ' A nested valid symbol is searched by IterateSubsystem, which can set
                    ' blnConnected and the child block-reference IDs but never the port-type
                    ' strings.
                    IterateSubsystem(acTrans, BlockReffer, blkRef, StartPointPortID, EndPointPortID, PlineStartPoint, PlineEndPoint, blnConnected, StartPointPortChildBlkRefId, EndPointPortChildBlkRefId)
                    ' The scan stops early only on this branch, once both IDs are non-null,
                    ' including IDs set earlier by direct ports. Without that, direct PORT blocks
                    ' are scanned to the end.
                    If Not StartPointPortID.IsNull And Not EndPointPortID.IsNull Then
                        Exit While
                    End If
                Else
                    If strBlockName.ToUpperInvariant = "PORT" Then
                        ' The port position is in definition coordinates and is moved into the
                        ' polyline's space by the symbol's transform.
                        Dim BlockLocation As Point3d = BlockReffer.Position.TransformBy(blkRef.BlockTransform)
                        Dim BlockExtents As Extents3d = BlockReffer.GeometryExtentsBestFit
                        Dim myScale As Double = Math.Abs(blkRef.ScaleFactors.Coordinate(0))
                        ' The port's definition-space width times the absolute X scale gives the
                        ' match radius. For example, a width of 2.5 with an X scale of -2 gives
                        ' PortDia 5, so an endpoint within 5 units matches.
                        Dim PortDia As Double = (BlockExtents.MaxPoint.X - BlockExtents.MinPoint.X) * myScale
                        ' Start is tested before end, so a port within range of both endpoints, as
                        ' on a very short polyline, is assigned to the start only.
                        If BlockLocation.DistanceTo(PlineStartPoint) < PortDia Then
                            StartPointPortID = BlockReffer.ObjectId
                            blnConnected = True

                            ' Tags are compared in upper case, so "port_type" and "PORT_TYPE" both
                            ' match, and tags not listed here are ignored.
                            If BlockReffer.AttributeCollection.Count > 0 Then

                                For Each ids As ObjectId In BlockReffer.AttributeCollection

                                    Dim acAttRef As AttributeReference = acTrans.GetObject(ids, OpenMode.ForRead)

                                    If acAttRef.Tag.ToUpperInvariant = "PORT_TYPE" Then
                                        StSymbolPortType = acAttRef.TextString
                                    ElseIf acAttRef.Tag.ToUpperInvariant = "FREE2" Then
                                        StPortConnectionType = acAttRef.TextString
                                    ElseIf acAttRef.Tag.ToUpperInvariant = "FREE1" Then
                                        StConnectionAppType = acAttRef.TextString
                                    End If
                                Next
                            End If
                        ElseIf BlockLocation.DistanceTo(PlineEndPoint) < PortDia Then
                            EndPointPortID = BlockReffer.ObjectId
                            blnConnected = True

                            If BlockReffer.AttributeCollection.Count > 0 Then
                                For Each ids As ObjectId In BlockReffer.AttributeCollection
                                    Dim acAttRef As AttributeReference = acTrans.GetObject(ids, OpenMode.ForRead)

                                    If acAttRef.Tag.ToUpperInvariant = "PORT_TYPE" Then
                                        EndSymbolPortType = acAttRef.TextString
                                    ElseIf acAttRef.Tag.ToUpperInvariant = "FREE2" Then
                                        EndPortConnectionType = acAttRef.TextString
                                    ElseIf acAttRef.Tag.ToUpperInvariant = "FREE1" Then
                                        EndConnectionAppType = acAttRef.TextString
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If ''End of symbol testing
                BlockReffer.Dispose()
            End If

            ObjDbObject.Dispose()

        End While

        ' True if any PORT matched either end at this level or inside a nested symbol, even if the
        ' other end found nothing.
        Return blnConnected

    End Function
    ''' <summary>
    ''' Searches one nested symbol's definition for PORT blocks near StartPoint or EndPoint,
    ''' expressed in the parent's coordinate space. It records the port ID, marks the connection,
    ''' and stores the nested symbol's ID as the child reference. Deeper symbols are not searched,
    ''' attributes are not read, and later matches overwrite earlier ones.
    ''' </summary>
    Private Sub IterateSubsystem(ByVal acTrans As Transaction, ByVal blkRef As BlockReference, _
                                 ByVal ParentBlock As BlockReference, _
                                 ByRef StartPointPortID As ObjectId, ByRef EndPointPortID As ObjectId, _
                                 ByVal StartPoint As Point3d, ByVal EndPoint As Point3d, _
                                 ByRef isConnectedToSymbol As Boolean, _
                                 Optional ByRef StartPointPortChildBlkRefID As ObjectId = Nothing, _
                                 Optional ByRef EndPointPortChildBlkRefID As ObjectId = Nothing)
        Dim BlkTabelRec As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)
        Dim blockEnum As BlockTableRecordEnumerator = BlkTabelRec.GetEnumerator()
        Dim strBlockName As String = ""

        While blockEnum.MoveNext

            Dim ObjDbObject As DBObject = acTrans.GetObject(blockEnum.Current, OpenMode.ForRead)
            If TypeOf ObjDbObject Is BlockReference Then
                Dim BlockRef As BlockReference = ObjDbObject

                If BlockRef.IsDynamicBlock Then
                    Dim dynamicBlock As BlockTableRecord = acTrans.GetObject(BlockRef.DynamicBlockTableRecord, OpenMode.ForRead)
                    strBlockName = dynamicBlock.Name
                Else
                    strBlockName = BlockRef.Name
                End If
                ''End of Block testing part
                If strBlockName.ToUpperInvariant = "PORT" Then
                    Dim BlockLocation As Point3d = BlockRef.Position.TransformBy(blkRef.BlockTransform)
                    ' Two transforms are applied in turn, child then parent, to bring the port
                    ' from the nested definition into the parent's space, matching the frame in
                    ' which the caller's polyline points are given.
                    Dim BlockLocationT As Point3d = BlockLocation.TransformBy(ParentBlock.BlockTransform)

                    Dim CurrentBoundaryE As Extents3d = BlockRef.GeometryExtentsBestFit
                    Dim MaxX As Point3d = CurrentBoundaryE.MaxPoint.TransformBy(ParentBlock.BlockTransform)
                    Dim MinX As Point3d = CurrentBoundaryE.MinPoint.TransformBy(ParentBlock.BlockTransform)
                    Dim myScale As Double = Math.Abs(blkRef.ScaleFactors.Coordinate(0))

                    ' The extents corners pass through the parent transform only, and Math.Abs
                    ' keeps the width positive when that transform mirrors X. The width is then
                    ' scaled by the nested symbol's absolute X scale.
                    Dim PortDia As Double = Math.Abs(MaxX.X - MinX.X) * myScale

                    ' As in the caller, start wins over end when a port lies within range of both
                    ' endpoints.
                    If BlockLocationT.DistanceTo(StartPoint) < PortDia Then
                        StartPointPortID = BlockRef.ObjectId
                        isConnectedToSymbol = True
                        StartPointPortChildBlkRefID = blkRef.ObjectId
                    ElseIf BlockLocationT.DistanceTo(EndPoint) < PortDia Then
                        EndPointPortID = BlockRef.ObjectId
                        isConnectedToSymbol = True
                        EndPointPortChildBlkRefID = blkRef.ObjectId
                    End If
                End If
                BlockRef.Dispose()
            End If

            ObjDbObject.Dispose()

        End While
    End Sub
    ''' <summary>
    ''' Adds every connection whose start or end is recorded as attached to symObjID. IDs already in
    ''' the collection are kept and not added twice.
    ''' </summary>
    Public Sub SelectAllConnectionsinSameSymbol(ByVal acDoc As Document, ByVal symObjID As ObjectId, ByRef ObjIdCollection As ObjectIdCollection)
        If ObjIdCollection Is Nothing Then ObjIdCollection = New ObjectIdCollection
        Using tr As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                For Each oConn As KeyValuePair(Of ObjectId, Connection) In ConnectionsCollection
                    ' Connections whose entity or dictionary key has been erased are skipped, so
                    ' stale entries in ConnectionsCollection are never returned.
                    If oConn.Value.ObjectId.IsErased Then Continue For
                    If oConn.Key.IsErased Then Continue For
                    If ObjIdCollection.Contains(oConn.Value.ObjectId) Then Continue For
                    If oConn.Value.StartConnectedToSymbolID = symObjID Or oConn.Value.EndConnectedToSymbolID = symObjID Then
                        ' A failed Add is swallowed so one bad entry does not stop the scan; any
                        ' other exception aborts the transaction and leaves the collection partly
                        ' filled.
                        Try
                            ObjIdCollection.Add(oConn.Value.ObjectId)
                        Catch ex As System.Exception

                        End Try

                    End If
                Next
                tr.Commit()
            Catch
                tr.Abort()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Adds every other connection whose XY bounding box overlaps the given polyline's box, widened
    ''' by PublicFunctions.oJoinTolerance. Z is ignored, and the given polyline itself is never
    ''' added.
    ''' </summary>
    Public Sub SelectAllConnectionsForALine(ByVal acDoc As Document, ByVal oConnection As Polyline, ByRef ObjIdCollection As ObjectIdCollection)
        If ObjIdCollection Is Nothing Then ObjIdCollection = New ObjectIdCollection
        Dim LineStartPointMaxX As Point3d = oConnection.GeometricExtents.MaxPoint
        Dim LineStartPointMinX As Point3d = oConnection.GeometricExtents.MinPoint
        Dim ptStart1 As Point3d
        Dim ptStart2 As Point3d
        ' Only three corners are kept: ptStart1 is (minX,minY), ptStart2 supplies maxX, and
        ' ptstart3 supplies maxY. The same layout is used for each candidate below.
        ptStart1 = New Point3d(LineStartPointMinX.X, LineStartPointMinX.Y, 0)
        ptStart2 = New Point3d(LineStartPointMaxX.X, LineStartPointMinX.Y, 0)
        Dim ptstart3 As Point3d = New Point3d(LineStartPointMinX.X, LineStartPointMaxX.Y, 0)

        Using tr As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                For Each oConn As KeyValuePair(Of ObjectId, Connection) In ConnectionsCollection
                    If oConn.Key.IsErased Then Continue For
                    If oConn.Value.ObjectId = oConnection.ObjectId Then Continue For
                    If ObjIdCollection.Contains(oConn.Value.ObjectId) Then Continue For
                    ' Any entity that cannot be opened or read as a Polyline throws inside this
                    ' Try and is skipped; it is then not disposed.
                    Try
                        Dim opln As Polyline = tr.GetObject(oConn.Value.ObjectId, OpenMode.ForRead)
                        Dim ptEnd1 As Point3d
                        Dim ptEnd2 As Point3d
                        Dim LineEndPointMaxX As Point3d = opln.GeometricExtents.MaxPoint
                        Dim LineEndPointMinX As Point3d = opln.GeometricExtents.MinPoint
                        ptEnd1 = New Point3d(LineEndPointMinX.X, LineEndPointMinX.Y, 0)
                        ptEnd2 = New Point3d(LineEndPointMaxX.X, LineEndPointMinX.Y, 0)
                        Dim ptend3 As Point3d = New Point3d(LineEndPointMinX.X, LineEndPointMaxX.Y, 0)
                        ' A standard box-overlap test run on each axis in both directions. For
                        ' example, a line with X 0..10 and a candidate with X 12..12 pass only if
                        ' 12 <= 10 + oJoinTolerance, that is, if the tolerance is at least 2.
                        If ptStart1.X <= ptEnd2.X + PublicFunctions.oJoinTolerance Then
                            If ptEnd1.X <= ptStart2.X + PublicFunctions.oJoinTolerance Then
                                If ptStart1.Y <= ptend3.Y + PublicFunctions.oJoinTolerance Then
                                    If ptEnd1.Y <= ptstart3.Y + PublicFunctions.oJoinTolerance Then
                                        ObjIdCollection.Add(oConn.Value.ObjectId)
                                    End If
                                End If
                            End If
                        End If
                        opln.Dispose()
                    Catch ex As System.Exception

                    End Try
                Next
                tr.Commit()
            Catch
                tr.Abort()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Unlike the other selectors, this one replaces the caller's collection and puts the line
    ''' itself first. It then adds only the connections with an endpoint directly touching one of
    ''' its endpoints; neighbours further along the chain are not followed.
    ''' </summary>
    Public Sub SelectConnectionsForALine(ByVal acDoc As Document, ByVal oConnection As Polyline, ByRef ObjIdCollection As ObjectIdCollection)
        ObjIdCollection = New ObjectIdCollection
        ObjIdCollection.Add(oConnection.ObjectId)
        ' The tolerance is 0.2 unless the drawing settings say Metric, in which case it is 5.08.
        ' The settings are read once and cached in ObjSettingsutility.
        Dim Tolorence As Double = 0.2
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = ZalviNex2024_Utility.CUtility.ReadData(acDocument)
        If ObjSettingsutility.DrawingUnit = ZalviNex2024_Utility.Settings.EnumUnitType.Metric Then
            Tolorence = 5.08
        End If

        Using tr As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                For Each oConn As KeyValuePair(Of ObjectId, Connection) In ConnectionsCollection
                    If oConn.Key.IsErased Then Continue For
                    If oConn.Value.ObjectId = oConnection.ObjectId Then Continue For
                    If ObjIdCollection.Contains(oConn.Value.ObjectId) Then Continue For
                    Try
                        Dim opln As Polyline = tr.GetObject(oConn.Value.ObjectId, OpenMode.ForRead)
                        ' All four start/end pairings are checked, so direction does not matter.
                        ' For example, an end at (10,0) and a start at (10.15,0) are 0.15 apart
                        ' and match at 0.2, while a gap of 0.3 matches only under the metric
                        ' tolerance.
                        If oConnection.StartPoint.DistanceTo(opln.StartPoint) <= Tolorence Or oConnection.StartPoint.DistanceTo(opln.EndPoint) <= Tolorence Or oConnection.EndPoint.DistanceTo(opln.StartPoint) <= Tolorence Or oConnection.EndPoint.DistanceTo(opln.EndPoint) <= Tolorence Then
                            ObjIdCollection.Add(oConn.Value.ObjectId)
                        End If
                    Catch ex As System.Exception

                    End Try

                Next
                tr.Commit()
            Catch
                tr.Abort()
            End Try
        End Using

    End Sub


End Class
