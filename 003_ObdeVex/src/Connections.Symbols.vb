' Tests, records and updates the links between polyline connections and symbol block references in
' an AutoCAD drawing. ConnectionsCollection maps each connection polyline's id to a Connection
' record that holds the symbol and port ids at its start and end. The lookup, delete and
' line-update methods scan that map, and several public ones call ReadConnections first so the map
' matches the drawing. The intersection test builds temporary rectangles from entity extents, or
' checks a segment-like polyline end by end. SymbolsCollection caches each symbol's best-fit
' extents and X scale, and these are refreshed after scaling or during in-place reference editing.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD2024_Utility


Partial Public Class Connections

#Region "CreateBoundary and Intersection Check for Symbols"
    ''' <summary>
    ''' Draws a rectangle from blkref's best-fit extents into model space, using only X and Y. The
    ''' fifth vertex repeats the first to close the outline, and the Closed flag is not set. The
    ''' polyline joins the caller's transaction, so it is kept only if that transaction commits.
    ''' </summary>
    Private Sub CreateBoundary(ByVal blkref As BlockReference, ByVal acTrans As Transaction)
        Dim acBlkTbl As BlockTable
        acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForWrite)
        Dim acBlkTblRec As BlockTableRecord
        acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        Dim acPline As Polyline
        Dim extends As Extents3d = blkref.GeometryExtentsBestFit
        Dim maxPt As Point3d = extends.MaxPoint
        Dim minPt As Point3d = extends.MinPoint
        acPline = New Polyline()
        acPline.AddVertexAt(0, New Point2d(minPt.X, minPt.Y), 0, 0, 0)
        acPline.AddVertexAt(1, New Point2d(maxPt.X, minPt.Y), 0, 0, 0)
        acPline.AddVertexAt(2, New Point2d(maxPt.X, maxPt.Y), 0, 0, 0)
        acPline.AddVertexAt(3, New Point2d(minPt.X, maxPt.Y), 0, 0, 0)
        acPline.AddVertexAt(4, New Point2d(minPt.X, minPt.Y), 0, 0, 0)
        acBlkTblRec.AppendEntity(acPline)
        acTrans.AddNewlyCreatedDBObject(acPline, True)
    End Sub
    ''' <summary>
    ''' Returns True when pl touches the symbol. For a block reference, each sub-entity's bounds are
    ''' mapped to world coordinates and turned into a temporary rectangle, and pl is tested against
    ''' it. For a polyline that reduces to one segment, the extended intersection must fall within 2
    ''' units of that segment's lower or left end.
    ''' </summary>
    Private Function IsIntersectWithSymbolEntity(acTrans As Transaction, SymbolObjId As ObjectId, pl As Line) As Boolean
        If SymbolObjId.IsNull Then
            Return False
        End If
        Dim foundIt As Boolean = False
        Dim isInsidePort As Boolean = False
        Dim ext1Val As IntPtr = Nothing
        Dim ext2Val As IntPtr = Nothing
        Dim pline As Polyline = Nothing
        Dim obj As Entity = acTrans.GetObject(SymbolObjId, OpenMode.ForRead)
        If TypeOf obj Is BlockReference Then
            Dim blkref As BlockReference = CType(obj, BlockReference)
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(blkref.BlockTableRecord, OpenMode.ForRead)
            Dim acBlkEnums As BlockTableRecordEnumerator = acBlkTblRec.GetEnumerator()

            While acBlkEnums.MoveNext()
                Dim ent As DBObject = acTrans.GetObject(acBlkEnums.Current, OpenMode.ForRead)
                ' Reset for each sub-entity so that the stricter PORT rule applies only to the
                ' rectangle built from a port block.
                isInsidePort = False
                If ent.Bounds.HasValue Then
                    Dim extents As Extents3d = ent.Bounds.Value
                    ' Only the two extent corners are transformed, so the rectangle is the
                    ' axis-aligned box spanned by those two world points.
                    Dim maxPt As Point3d = extents.MaxPoint.TransformBy(blkref.BlockTransform)
                    Dim minPt As Point3d = extents.MinPoint.TransformBy(blkref.BlockTransform)
                    ' The temporary rectangles are never added to the database, so each one is
                    ' disposed here before it is replaced.
                    If pline IsNot Nothing Then pline.Dispose()
                    pline = New Polyline()
                    pline.AddVertexAt(0, New Point2d(minPt.X, minPt.Y), 0, 0, 0)
                    pline.AddVertexAt(1, New Point2d(maxPt.X, minPt.Y), 0, 0, 0)
                    pline.AddVertexAt(2, New Point2d(maxPt.X, maxPt.Y), 0, 0, 0)
                    pline.AddVertexAt(3, New Point2d(minPt.X, maxPt.Y), 0, 0, 0)
                    pline.AddVertexAt(4, New Point2d(minPt.X, minPt.Y), 0, 0, 0)
                    If TypeOf ent Is BlockReference Then
                        Dim insertedblock As BlockReference = DirectCast(ent, BlockReference)
                        Dim BlkName As String = ""
                        ' A dynamic block reference can carry an anonymous name, so the defining
                        ' record's name is read to recognise PORT blocks.
                        If insertedblock.IsDynamicBlock Then
                            Dim dyBlockTableRecord As BlockTableRecord = acTrans.GetObject(insertedblock.DynamicBlockTableRecord, OpenMode.ForRead)
                            BlkName = dyBlockTableRecord.Name
                        Else
                            BlkName = insertedblock.Name
                        End If
                        If BlkName.ToUpperInvariant.Equals("PORT") Then
                            isInsidePort = True
                        End If
                    End If
                End If
                ' After the first hit, the remaining sub-entities are still enumerated but no
                ' longer tested.
                If Not foundIt Then
                    If pline IsNot Nothing Then

                        Dim points As Point3dCollection = New Point3dCollection()
                        ' OnBothOperands counts only points that lie on both the rectangle edges
                        ' and pl itself, with neither one extended.
                        pline.IntersectWith(pl, Intersect.OnBothOperands, points, ext1Val, ext2Val)
                        If isInsidePort Then
                            ' A port needs two crossings. A line passing right through a port box
                            ' meets two edges and counts as a hit, while a line that stops inside
                            ' the port crosses one edge and does not.
                            If points.Count > 1 Then
                                foundIt = True
                            End If
                        Else
                            If points.Count > 0 Then
                                foundIt = True
                            End If
                        End If
                    End If
                End If

            End While
            ' Disposes the last rectangle the loop built.
            If pline IsNot Nothing Then pline.Dispose()
            If foundIt Then
                Return True
            Else
                Return False
            End If

        ElseIf TypeOf obj Is Polyline Then ''polymethod
            Dim polyObj As Polyline = obj
            ' Accepts polylines that reduce to a single segment: two vertices, three vertices with
            ' a repeated first or last pair, or four vertices with both end pairs repeated, which
            ' gives the segment from vertex 1 to vertex 2.
            If polyObj.NumberOfVertices = 2 OrElse
                   (polyObj.NumberOfVertices = 3 AndAlso polyObj.GetPoint2dAt(0) = polyObj.GetPoint2dAt(1)) OrElse
                   (polyObj.NumberOfVertices = 3 AndAlso polyObj.GetPoint2dAt(1) = polyObj.GetPoint2dAt(2)) OrElse
                   (polyObj.NumberOfVertices = 4 AndAlso polyObj.GetPoint2dAt(0) = polyObj.GetPoint2dAt(1) AndAlso polyObj.GetPoint2dAt(2) = polyObj.GetPoint2dAt(3)) Then
                Dim InterPoints As New Point3dCollection
                ' ExtendBoth treats both curves as unbounded, so a point is found even outside
                ' pl's length. The end checks below decide whether it counts.
                polyObj.IntersectWith(pl, Intersect.ExtendBoth, InterPoints,
                                      ext1Val, ext2Val)
                Dim result = False
                If InterPoints.Count > 0 Then
                    ' Only the first intersection point is used.
                    Dim intersectPoint As Point3d = InterPoints(0)
                    Dim symStart As Point3d = polyObj.StartPoint
                    Dim symEnd As Point3d = polyObj.EndPoint

                    ' Takes the polyline end nearer the intersection. The result is True only if
                    ' that end is the lower end of a vertical segment (X within 0.001) or the left
                    ' end otherwise, and it lies within 2 units of the intersection along that
                    ' axis. Example: segment (0,0)-(10,0) cut at x=1 is True; cut at x=9 the
                    ' nearer end is (10,0), which is not the left end, so it is False.
                    If (symEnd.DistanceTo(intersectPoint) < symStart.DistanceTo(intersectPoint)) Then
                        If (Math.Abs(symStart.X - symEnd.X) < 0.001) Then
                            If (symEnd.Y < symStart.Y) Then
                                If (Math.Abs(symEnd.Y - intersectPoint.Y) <= 2) Then
                                    result = True
                                Else
                                    result = False
                                End If
                            Else
                                result = False
                            End If
                        Else
                            If (symEnd.X < symStart.X) Then
                                If (Math.Abs(symEnd.X - intersectPoint.X) <= 2) Then
                                    result = True
                                Else
                                    result = False
                                End If
                            Else
                                result = False
                            End If
                        End If
                    Else
                        If (Math.Abs(symStart.X - symEnd.X) < 0.001) Then
                            If (symStart.Y < symEnd.Y) Then
                                If (Math.Abs(symStart.Y - intersectPoint.Y) <= 2) Then
                                    result = True
                                Else
                                    result = False
                                End If
                            Else
                                result = False
                            End If
                        Else
                            If (symStart.X < symEnd.X) Then
                                If (Math.Abs(symStart.X - intersectPoint.X) <= 2) Then
                                    result = True
                                Else
                                    result = False
                                End If
                            Else
                                result = False
                            End If
                        End If
                    End If

                Else
                End If
                Return result
            Else
            End If


        End If
        ' Null-free ids of other entity types, and polylines that do not reduce to a segment, give
        ' False.
        Return False
    End Function

#End Region

#Region "Copy Dictionary Collection"
    ''' <summary>
    ''' Builds a new dictionary holding the same key/value pairs, so a caller can enumerate it while
    ''' ConnectionsCollection itself is being changed.
    ''' </summary>
    Private Function CopyDict() As Dictionary(Of ObjectId, Connection)
        Dim dupConnectionsCol As New Dictionary(Of ObjectId, Connection)

        For Each entry In ConnectionsCollection
            dupConnectionsCol.Add(entry.Key, entry.Value)
        Next
        Return dupConnectionsCol
    End Function
#End Region

#Region "Orifice Disc "
    ''' <summary>
    ''' Reads the "OrificeDisk" XData on BlkRef. Each ASCII string in it is a disc block's handle.
    ''' Each disc is moved by the displacement that puts its insertion point on the nearest point of
    ''' acPline, without extending acPline, and the same displacement is then applied to its
    ''' balloons.
    ''' </summary>
    Private Sub UpdatesOrificeDisc(BlkRef As BlockReference, acTrans As Transaction, acPline As Polyline)
        Dim resbuf As ResultBuffer
        resbuf = BlkRef.GetXDataForApplication("OrificeDisk")
        If Not resbuf Is Nothing Then
            ' The SymbolProperty helper is created on first use and kept in the field for later
            ' calls.
            If objsymbolprop Is Nothing Then
                objsymbolprop = New SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
            End If
            Dim discHandle As String
            For Each rb As TypedValue In resbuf
                If rb.TypeCode = DxfCode.ExtendedDataAsciiString Then
                    discHandle = rb.Value.ToString()
                    ' The handle text is parsed with CLng, so it must be a decimal number string.
                    ' Non-numeric text throws here.
                    Dim objTblId As ObjectId = acDocument.Database.GetObjectId(False, New Handle(CLng(discHandle)), 0)
                    Dim discBlkRef As BlockReference = acTrans.GetObject(objTblId, OpenMode.ForRead)
                    Dim discPosition As Point3d = discBlkRef.Position
                    Dim closestPoint As Point3d = acPline.GetClosestPointTo(discPosition, False)
                    ' The disc is opened for write only while it is moved, then downgraded before
                    ' the balloons are relocated.
                    discBlkRef.UpgradeOpen()
                    Dim mattrans As Matrix3d = Matrix3d.Displacement(discPosition.GetVectorTo(closestPoint))
                    discBlkRef.TransformBy(mattrans)
                    discBlkRef.DowngradeOpen()
                    objsymbolprop.RelocateBalloons(discBlkRef, mattrans, acTrans, False)
                End If
            Next
        End If
    End Sub
#End Region

#Region "Update connected Lines to the Symbols"
    ''' <summary>
    ''' Re-fits every live line attached to Entity. Lines listed in FromConnectsId are updated with
    ''' True and lines in ToConnectsId with False. Entity must be a key in ConnectionsCollection or
    ''' the lookup throws. All edits share one open-close transaction, and any exception aborts them
    ''' all.
    ''' </summary>
    Friend Sub UpdatedConenctedLines(Entity As Polyline)
        Dim fromConnects As ObjectIdCollection = ConnectionsCollection(Entity.ObjectId).FromConnectsId
        Dim toConnects As ObjectIdCollection = ConnectionsCollection(Entity.ObjectId).ToConnectsId
        If fromConnects.Count > 0 Or toConnects.Count > 0 Then
            Using acTrans As OpenCloseTransaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartOpenCloseTransaction()
                Try
                    For Each objFromId As ObjectId In fromConnects
                        If Not objFromId.IsErased Then
                            Dim LineObj As Polyline = acTrans.GetObject(objFromId, OpenMode.ForRead)
                            LineObj.UpgradeOpen()
                            UpdateConnectionEnd(LineObj, Entity, True)
                            ' Flags the changed geometry so the display redraws the moved line
                            ' end.
                            LineObj.RecordGraphicsModified(True)
                            LineObj.DowngradeOpen()
                            LineObj.Dispose()
                        End If
                    Next
                    For Each objToid As ObjectId In toConnects
                        If Not objToid.IsErased Then
                            Dim LineObj As Polyline = acTrans.GetObject(objToid, OpenMode.ForRead)
                            LineObj.UpgradeOpen()
                            UpdateConnectionEnd(LineObj, Entity, False)
                            LineObj.RecordGraphicsModified(True)
                            LineObj.DowngradeOpen()
                            LineObj.Dispose()
                        End If
                    Next
                    acTrans.Commit()
                Catch

                    acTrans.Abort()
                End Try
            End Using
        End If
    End Sub
#End Region

#Region "HyDraw Find Connected Lines"
    ''' <summary>
    ''' Re-reads the connections, then maps each connection attached to SymbolsID to "EndPoint@PORT"
    ''' or "StartPoint@PORT". If both ends sit on this symbol, only the end is reported. The port
    ''' text is empty when the port id does not resolve to a named PORT block.
    ''' </summary>
    Public Function GetConnectedConnections(SymbolsID As ObjectId) As Dictionary(Of ObjectId, String)
        ReadConnections()
        Dim connetedConnections As New Dictionary(Of ObjectId, String)
        For Each connectobj As KeyValuePair(Of ObjectId, Connection) In ConnectionsCollection
            If (connectobj.Value.EndConnectedToSymbolID.Equals(SymbolsID)) Then
                Dim endportid As ObjectId = connectobj.Value.EndConnectedToPortID
                Dim portName As String = GetPortTextFromPortID(endportid)
                connetedConnections.Add(connectobj.Key, "EndPoint" & "@" & portName)
            ElseIf (connectobj.Value.StartConnectedToSymbolID.Equals(SymbolsID)) Then
                Dim startportid As ObjectId = connectobj.Value.StartConnectedToPortID
                Dim portName As String = GetPortTextFromPortID(startportid)
                connetedConnections.Add(connectobj.Key, "StartPoint" & "@" & portName)
            End If
        Next
        Return connetedConnections
    End Function

    ''' <summary>
    ''' Works like GetConnectedConnections but scans the collection that ConnectionsManager keeps
    ''' for acdoc, without re-reading it. Port names are still read through the active document.
    ''' </summary>
    Public Function GetConnectedConnectionsForPort(SymbolsID As ObjectId, acdoc As Document) As Dictionary(Of ObjectId, String)
        Dim Conn As Dictionary(Of ObjectId, Connection) = ConnectionsManager.GetAllConnections(acdoc).ConnectionsCollection

        Dim connetedConnections As New Dictionary(Of ObjectId, String)
        For Each connectobj As KeyValuePair(Of ObjectId, Connection) In Conn
            If (connectobj.Value.EndConnectedToSymbolID.Equals(SymbolsID)) Then
                Dim endportid As ObjectId = connectobj.Value.EndConnectedToPortID
                Dim portName As String = GetPortTextFromPortID(endportid)
                connetedConnections.Add(connectobj.Key, "EndPoint" & "@" & portName)
            ElseIf (connectobj.Value.StartConnectedToSymbolID.Equals(SymbolsID)) Then
                Dim startportid As ObjectId = connectobj.Value.StartConnectedToPortID
                Dim portName As String = GetPortTextFromPortID(startportid)
                connetedConnections.Add(connectobj.Key, "StartPoint" & "@" & portName)
            End If

        Next
        Return connetedConnections
    End Function

    ''' <summary>
    ''' Opens its own transaction on the active document's database. It returns the upper-cased
    ''' PORT_NAME attribute of a block named PORT, or an empty string for any other object, a
    ''' missing attribute or any exception. If several PORT_NAME attributes exist, the last one read
    ''' wins.
    ''' </summary>
    Public Function GetPortTextFromPortID(portId As ObjectId) As String
        Dim portName As String = String.Empty
        Dim obj As DBObject = Nothing
        Dim BlkRef As BlockReference = Nothing
        Dim tr As Transaction = Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Dim blockName As String = ""
        Using tr

            Try
                obj = tr.GetObject(portId, OpenMode.ForRead)
                If TypeOf obj Is BlockReference Then
                    BlkRef = CType(obj, BlockReference)
                    If BlkRef.IsDynamicBlock Then
                        Dim btr As BlockTableRecord = tr.GetObject(BlkRef.DynamicBlockTableRecord, OpenMode.ForRead)
                        blockName = btr.Name
                    Else
                        blockName = BlkRef.Name
                    End If
                    ' Names are compared upper-cased, so "Port" and "port" also match.
                    If blockName.ToUpperInvariant = "PORT" Then
                        Dim attrCol As AttributeCollection = BlkRef.AttributeCollection
                        For Each ObjID As ObjectId In attrCol
                            Dim attRef As AttributeReference = tr.GetObject(ObjID, OpenMode.ForRead)
                            If (attRef.Tag.ToUpperInvariant = "PORT_NAME") Then
                                portName = attRef.TextString.ToUpperInvariant
                            End If
                        Next
                    End If
                End If
                tr.Commit()
            Catch ex As System.Exception
                tr.Abort()
            End Try
        End Using
        Return portName
    End Function
#End Region

#Region "Delete all connections to Symbols"
    ''' <summary>
    ''' Erases every connection polyline whose start or end refers to any symbol in SymbolsID, using
    ''' the caller's transaction. Exit For stops checking further symbols once a polyline has been
    ''' erased, so no polyline is erased twice.
    ''' </summary>
    Public Sub DeleteConnectionsToSymbols(acTrans As Transaction, SymbolsID As ObjectIdCollection)
        ReadConnections()
        For Each connectobj As KeyValuePair(Of ObjectId, Connection) In ConnectionsCollection
            For Each objID As ObjectId In SymbolsID
                If (connectobj.Value.EndConnectedToSymbolID.Equals(objID) Or
                connectobj.Value.StartConnectedToSymbolID.Equals(objID)) Then
                    Dim acLine As Polyline = acTrans.GetObject(connectobj.Key, OpenMode.ForWrite)
                    acLine.Erase()
                    acLine.DowngradeOpen()
                    acLine.Dispose()
                    Exit For
                End If
            Next
        Next
    End Sub
#End Region

#Region "Connections Collection Update On Symbol Scaling"

    ''' <summary>
    ''' Update Symbol Boundary (SymbolData) in the Connections Collections
    ''' </summary>
    Private Sub UpdateSymbolData(blkID As ObjectId)
        ' Opens the block in its own open-close transaction and stores its current best-fit
        ' extents. A new entry also records the X scale, while an existing entry keeps its old
        ' scale and only gets the new boundary. Failures abort silently and leave the cache
        ' unchanged.
        Using xclTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                Dim BlkRef As BlockReference = xclTrans.GetObject(blkID, OpenMode.ForRead)
                ' Get the block reference
                If Not SymbolsCollection.ContainsKey(BlkRef.ObjectId) Then
                    Dim tmp As SymbolData = New SymbolData(BlkRef.ObjectId, BlkRef.GeometryExtentsBestFit, BlkRef.ScaleFactors.X)
                    SymbolsCollection.Add(BlkRef.ObjectId, tmp)
                Else
                    SymbolsCollection(BlkRef.ObjectId).UpdateBoundary(BlkRef.GeometryExtentsBestFit)
                End If
                BlkRef.Dispose()
                xclTrans.Commit()
            Catch
                xclTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Does the same as the id overload on a reference the caller has already opened. Exceptions
    ''' are swallowed.
    ''' </summary>
    Public Sub UpdateSymbolData(blkRef As BlockReference)
        Try
            If Not SymbolsCollection.ContainsKey(blkRef.ObjectId) Then
                Dim tmp As SymbolData = New SymbolData(blkRef.ObjectId, blkRef.GeometryExtentsBestFit, blkRef.ScaleFactors.X)
                SymbolsCollection.Add(blkRef.ObjectId, tmp)
            Else
                SymbolsCollection(blkRef.ObjectId).UpdateBoundary(blkRef.GeometryExtentsBestFit)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles a symbol nested in the subsystem block during reference editing. Extents are taken
    ''' from a copy moved through SubsysBlk.BlockTransform, so the cached boundary is in the outer
    ''' block's frame, while the key and the scale come from the untransformed reference.
    ''' </summary>
    Public Sub UpdateSymbolDataInRefEdit(blkRef As BlockReference, SubsysBlk As BlockReference)
        Try
            Dim transformedBlkRef As BlockReference = blkRef.GetTransformedCopy(SubsysBlk.BlockTransform)

            If Not SymbolsCollection.ContainsKey(blkRef.ObjectId) Then
                Dim tmp As SymbolData = New SymbolData(blkRef.ObjectId, transformedBlkRef.GeometryExtentsBestFit, blkRef.ScaleFactors.X)
                SymbolsCollection.Add(blkRef.ObjectId, tmp)
            Else
                SymbolsCollection(blkRef.ObjectId).UpdateBoundary(transformedBlkRef.GeometryExtentsBestFit)
            End If
            transformedBlkRef.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached X scale, or 1.0 for a symbol not yet in the cache.
    ''' </summary>
    Public Function GetSymbolScaleFactor(symbolID As ObjectId) As Double
        If SymbolsCollection.ContainsKey(symbolID) Then
            Return SymbolsCollection(symbolID).ScaleFactor
        End If
        Return 1.0
    End Function

#End Region

End Class
