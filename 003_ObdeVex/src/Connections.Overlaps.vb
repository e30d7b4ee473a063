' Moves connection polylines so they stop overlapping other connections and symbol port points.
' CheckIfConnectionOverlap walks a dictionary that maps each connection to a collection whose
' first two entries are symbol ids. It gathers the connections attached to those symbols and
' repeatedly calls NotLetConnectionsToOverlap to shift one segment at a time, then restores the
' original end vertices where they moved. RemoveOverlappingWithSymbolPort selects entities around
' each connection and passes them to CheckLineOverlappingWithSymbolPort, which nudges segments off
' nested PORT blocks lying on them. Settings are read lazily into the shared ObjSettingsutility
' field, and all edits go through the caller's transaction.
#Region "Imports"


Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports HyDrawCAD2024_Utility
Imports Autodesk.AutoCAD.Internal

#End Region

Partial Public Class Connections

    ''' <summary>
    ''' Each value collection must hold at least two ids, because entries 0 and 1 are read
    ''' unconditionally. A null first id skips the connection entirely, while a null second id only
    ''' leaves that symbol's connections out of the comparison set. Any exception ends processing of
    ''' the remaining keys without being reported.
    ''' </summary>
    Private Sub CheckIfConnectionOverlap(OverlapDict As Dictionary(Of ObjectId, ObjectIdCollection), acTrans As Transaction)
        Try
            If ObjSettingsutility Is Nothing Then
                ' Settings are loaded once and cached in the field, so later calls and
                ' RemoveOverlappingWithSymbolPort reuse the same object.
                ObjSettingsutility = CUtility.ReadData(acDocument)
            End If
            For i As Integer = OverlapDict.Count - 1 To 0 Step -1
                Dim _connObjId As ObjectId = OverlapDict.Keys(i)
                Dim _firstSymbObjID As ObjectId = OverlapDict(_connObjId)(0)
                Dim _secondSymbObjID As ObjectId = OverlapDict(_connObjId)(1)
                Dim _Line As Polyline = acTrans.GetObject(_connObjId, OpenMode.ForWrite)
                ' A polyline with zero or one vertex has no segment to test or move.
                If _Line.NumberOfVertices <= 1 Then
                    Continue For
                End If
                Dim Conn As Connection = ConnectionsManager.GetConnection(acDocument, _Line.ObjectId)
                If Not _firstSymbObjID.IsNull Then
                    ' The original end points are captured before any segment moves, so the final
                    ' step can tell whether an end was displaced.
                    Dim StartP As New Point2d
                    Dim EndP As New Point2d
                    StartP = _Line.GetPoint2dAt(0)
                    EndP = _Line.GetPoint2dAt(_Line.NumberOfVertices - 1)
                    Dim startPoint As New Point2d
                    Dim ConObjIdCol As New ObjectIdCollection
                    ' Connections on both symbols are accumulated into one collection, and that
                    ' collection is the set each segment is tested against.
                    ConnectionsManager.GetAllConnections(acDocument).SelectAllConnectionsinSameSymbol(acDocument, _firstSymbObjID, ConObjIdCol)
                    If Not _secondSymbObjID.IsNull Then
                        ConnectionsManager.GetAllConnections(acDocument).SelectAllConnectionsinSameSymbol(acDocument, _secondSymbObjID, ConObjIdCol)
                    End If
                    DistanceBetweenLines = ObjSettingsutility.LineDistance
                    ' The clearance starts as the configured line distance on both axes and is
                    ' raised per axis to the grid unit below. For example, a line distance of 5
                    ' with snap on and GRIDUNIT (10,10) gives (10,10).
                    Dim SymbClearance As New Point2d(DistanceBetweenLines, DistanceBetweenLines)
                    Dim gridSpace As Point2d

                    ' When snap is off, gridSpace keeps its default (0,0), so the two comparisons
                    ' below leave the clearance unchanged.
                    If CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("SNAPMODE")) = 1 Then
                        Dim gridVal As Object = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("GRIDUNIT")
                        gridSpace = CType(gridVal, Point2d)
                    End If

                    If SymbClearance.Y < gridSpace.Y Then
                        SymbClearance = New Point2d(SymbClearance.X, gridSpace.Y)
                    End If

                    If SymbClearance.X < gridSpace.X Then
                        SymbClearance = New Point2d(gridSpace.X, SymbClearance.Y)
                    End If
                    Dim CLineoverlap As Boolean = True
                    ' Each pass scans segments from the start. When a segment is shifted, its two
                    ' vertices are written back from the ByRef points and the scan restarts,
                    ' because moving one segment changes its neighbours' geometry. The loop ends
                    ' only when a full pass finds no segment reported as overlapping.
                    While CLineoverlap
                        For j As Integer = 0 To _Line.NumberOfVertices - 2
                            Dim sP As Point3d = _Line.GetPoint3dAt(j)
                            Dim eP As Point3d = _Line.GetPoint3dAt((j + 1))
                            ' NotLetConnectionsToOverlap ends without an explicit return when
                            ' nothing is moved, and that Nothing compares unequal to True, so the
                            ' segment counts as clear.
                            If NotLetConnectionsToOverlap(acTrans, _firstSymbObjID, _secondSymbObjID, sP, eP, _Line.ObjectId, ConObjIdCol, startPoint, SymbClearance, _
                                ObjSettingsutility) = True Then
                                CLineoverlap = True
                                _Line.SetPointAt(j, New Point2d(sP.X, sP.Y))
                                _Line.SetPointAt((j + 1), New Point2d(eP.X, eP.Y))
                                Exit For
                            Else
                                CLineoverlap = False
                            End If
                        Next
                    End While
                    ' A moved start vertex would detach the line from its symbol, so the original
                    ' start is put back in front, giving a short connecting leg. The exception is
                    ' a start attached to a live connection that the shifted point still lies on;
                    ' there the new start is kept.
                    If Not StartP.Equals(_Line.GetPoint2dAt(0)) Then
                        If Not Conn.isStartContsToConnection OrElse Conn.StartConnectedToConnectionID.IsErased Then
                            _Line.AddVertexAt(0, StartP, 0, 0, 0)
                        Else
                            Dim sP As Point3d = New Point3d(_Line.GetPoint2dAt(0).X, _Line.GetPoint2dAt(0).Y, 0)
                            Dim Pl As Polyline
                            Dim objID As ObjectId = Conn.StartConnectedToConnectionID
                            Pl = acTrans.GetObject(objID, OpenMode.ForRead)
                            ' GetClosestPointTo with extend set to False returns the point itself
                            ' only when it lies on that polyline, within the default tolerance.
                            If Pl.GetClosestPointTo(sP, False).IsEqualTo(sP) = False Then
                                _Line.AddVertexAt(0, StartP, 0, 0, 0)
                            End If
                        End If
                    End If
                    ' The end is handled the same way as the start, except that the original end
                    ' is appended after the last vertex instead of inserted at index 0.
                    If Not EndP.Equals(_Line.GetPoint2dAt((_Line.NumberOfVertices - 1))) Then 'add vertex only if the end point has moved
                        If Not Conn.isEndContsToConnection OrElse Conn.EndConnectedToConnectionID.IsErased Then
                            _Line.AddVertexAt(_Line.NumberOfVertices, EndP, 0, 0, 0)
                        Else
                            Dim eP As Point3d = New Point3d(_Line.GetPoint2dAt(_Line.NumberOfVertices - 1).X, _Line.GetPoint2dAt(_Line.NumberOfVertices - 1).Y, 0)
                            Dim Pl As Polyline
                            Dim objID As ObjectId = Conn.EndConnectedToConnectionID
                            Pl = acTrans.GetObject(objID, OpenMode.ForRead)
                            If Pl.GetClosestPointTo(eP, False).IsEqualTo(eP) = False Then
                                _Line.AddVertexAt(_Line.NumberOfVertices, EndP, 0, 0, 0)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As System.Exception

        End Try
    End Sub
#Region "Remove Port Points in Connections"
    ''' <summary>
    ''' Runs under its own document lock, which is released by the Using block even if an exception
    ''' is swallowed.
    ''' </summary>
    Public Sub RemoveOverlappingWithSymbolPort(OverlappDict As Dictionary(Of ObjectId, ObjectIdCollection), acTrans As Transaction)
        Utils.PostCommandPrompt()
        Utils.SetFocusToDwgView()
        Using _PrevDocumentLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            ' The point set is declared outside the loop, so each selection polygon also contains
            ' the vertices of every connection processed before it.
            Dim ConLineSET As New Point3dCollection
            Try
                ' The offset applied to a segment found crossing a port is 2 in imperial drawings
                ' and 0.0788 in metric ones.
                Dim CPLineOverlapnum As Double = 2
                If ObjSettingsutility Is Nothing Then
                    ObjSettingsutility = CUtility.ReadData(acDocument)
                End If
                Dim drgsetting As Settings = ObjSettingsutility
                If drgsetting.DrawingUnit = Settings.EnumUnitType.Metric Then
                    CPLineOverlapnum = 0.0788
                End If
                Dim _ed As Editor = acDocument.Editor
                Dim ObjIDCol As New ObjectIdCollection
                For Each _connLine As KeyValuePair(Of ObjectId, ObjectIdCollection) In OverlappDict

                    Dim _Line As Polyline = acTrans.GetObject(_connLine.Key, OpenMode.ForWrite)
                    ObjIDCol = New ObjectIdCollection
                    For i As Integer = 0 To _Line.NumberOfVertices - 1
                        ' The Contains check keeps duplicate vertices out of the polygon.
                        If Not ConLineSET.Contains(_Line.GetPoint3dAt(i)) Then
                            ConLineSET.Add(_Line.GetPoint3dAt(i))
                        End If
                    Next
                    ' The start point is appended once more after the loop so the polygon closes
                    ' back on its first vertex.
                    ConLineSET.Add(_Line.StartPoint)
                    Dim _Pse As PromptSelectionResult = Nothing
                    ' A crossing-polygon selection returns entities inside or crossing the
                    ' polygon. Any status other than OK leaves the id collection empty, so nothing
                    ' on that line is moved.
                    _Pse = _ed.SelectCrossingPolygon(ConLineSET)
                    If _Pse.Status = PromptStatus.OK Then
                        For Each _Soid As ObjectId In _Pse.Value.GetObjectIds()
                            ObjIDCol.Add(_Soid)
                        Next
                    End If
                    CheckLineOverlappingWithSymbolPort(_Line, ObjIDCol, acTrans, CPLineOverlapnum)
                Next
            Catch ex As System.Exception
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Only the first port found lying strictly inside the line is acted on. Ports matching either
    ''' end within 0.01 are skipped, because a connection legitimately ends on a port.
    ''' </summary>
    Private Sub CheckLineOverlappingWithSymbolPort(ConLine As Polyline, objidcol As ObjectIdCollection, acTrans As Transaction, Dist As Double)
        Dim pt3d As New Point3d

        Dim tol As New Autodesk.AutoCAD.Geometry.Tolerance(0.01, 0.01)
        Dim flag As Boolean = False
        For Each Soid As ObjectId In objidcol
            Dim ent As Entity = acTrans.GetObject(Soid, OpenMode.ForRead)
            If TypeOf ent Is BlockReference Then
                Dim bref As BlockReference = ent
                Dim btrec As BlockTableRecord = acTrans.GetObject(bref.BlockTableRecord, OpenMode.ForRead)
                For Each StroID As ObjectId In btrec
                    Dim obj As DBObject = acTrans.GetObject(StroID, OpenMode.ForRead)
                    If TypeOf obj Is BlockReference Then
                        Dim iBref As BlockReference = obj
                        Dim blkName As String = ""
                        ' For dynamic blocks the name is taken from the dynamic definition, since
                        ' an anonymous variant's own name would not read PORT. The comparison is
                        ' case-insensitive.
                        If iBref.IsDynamicBlock = True Then
                            Dim icountBtr As BlockTableRecord = acTrans.GetObject(iBref.DynamicBlockTableRecord, OpenMode.ForRead)
                            blkName = icountBtr.Name
                        Else
                            blkName = iBref.Name
                        End If
                        If blkName.ToUpperInvariant.Equals("PORT") Then
                            ' The nested port's position is in block-definition coordinates, so
                            ' the outer reference's transform maps it into drawing space before it
                            ' is compared with the polyline.
                            pt3d = iBref.Position.TransformBy(bref.BlockTransform)
                            If pt3d.IsEqualTo(ConLine.StartPoint, tol) Or pt3d.IsEqualTo(ConLine.EndPoint, tol) Then
                                ' Continue For here moves on to the next entity in the block
                                ' definition.
                                Continue For
                            End If
                            If ConLine.GetClosestPointTo(pt3d, False) = pt3d Then
                                flag = True
                                Exit For
                            End If
                        End If
                    End If
                Next
                ' After the inner loop exits on a hit, this also stops the outer scan, so pt3d
                ' keeps the position of the port that was found.
                If flag Then Exit For
            End If
        Next

        If flag Then
            Dim Conn As Connection = ConnectionsManager.GetConnection(acDocument, ConLine.ObjectId)
            Dim startPoint As New Point3d
            Dim endPoint As New Point3d
            Dim ln As New Line
            ' Every segment containing the port is shifted by Dist. A vertical segment, with an X
            ' difference under 0.01, moves in +X; any other segment moves in +Y. For example, with
            ' Dist 2, segment (0,0)-(0,10) and a port at (0,5), the segment becomes (2,0)-(2,10).
            For i As Integer = 0 To ConLine.NumberOfVertices - 2
                startPoint = ConLine.GetPoint3dAt(i)
                endPoint = ConLine.GetPoint3dAt(i + 1)
                ln = New Line(startPoint, endPoint)
                ' A temporary Line is built per segment so the closest-point test covers that
                ' segment only, not the whole polyline.
                If ln.GetClosestPointTo(pt3d, False) = pt3d Then
                    If Math.Abs(startPoint.X - endPoint.X) < 0.01 Then
                        ConLine.SetPointAt(i, New Point2d(startPoint.X + Dist, startPoint.Y))
                        ConLine.SetPointAt((i + 1), New Point2d(endPoint.X + Dist, endPoint.Y))
                    Else
                        ConLine.SetPointAt(i, New Point2d(startPoint.X, startPoint.Y + Dist))
                        ConLine.SetPointAt((i + 1), New Point2d(endPoint.X, endPoint.Y + Dist))
                    End If
                End If
            Next

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns True and updates startPoint, endPoint and SymbolClearance through ByRef only when
    ''' the segment overlaps another connection in ConnObjCol. Diagonal segments and non-overlapping
    ''' ones fall through without a value.
    ''' </summary>
    Private Function NotLetConnectionsToOverlap(acTrans As Transaction, FirstSymbolObjID As ObjectId, SecondSymbolObjID As ObjectId, ByRef startPoint As Point3d, ByRef endPoint As Point3d, OriginalConnecioObjID As ObjectId, ConnObjCol As ObjectIdCollection, ByRef SymbolClearance As Point2d, GridSpace As Point2d, drgSetting As Settings)
        Dim Direction As String = String.Empty
        Try
            ' The segment is copied into a two-vertex polyline so the shared overlap check can
            ' compare exactly this segment, excluding OriginalConnecioObjID.
            Dim ConnLn As New Polyline(2)

            ConnLn.AddVertexAt(0, New Point2d(startPoint.X, startPoint.Y), 0, 0, 0)
            ConnLn.AddVertexAt(1, New Point2d(endPoint.X, endPoint.Y), 0, 0, 0)
            If PublicFunctions.CheckForOverlappingConnections(ConnLn, ConnObjCol, acTrans, drgSetting, OriginalConnecioObjID) Then
                Dim Ln1 As Line
                ' For a horizontal segment, a probe line is placed below it at clearance plus
                ' grid. The second symbol is tested only if the first does not intersect the
                ' probe.
                If Math.Abs(startPoint.Y - endPoint.Y) < 0.01 Then
                    Ln1 = New Line(New Point3d(startPoint.X, startPoint.Y - (SymbolClearance.Y + GridSpace.Y), 0), New Point3d(endPoint.X, endPoint.Y - (SymbolClearance.Y + GridSpace.Y), 0))
                    Dim LnBottom As Boolean = IsIntersectWithSymbolEntity(acTrans, FirstSymbolObjID, Ln1)
                    If Not LnBottom Then
                        LnBottom = IsIntersectWithSymbolEntity(acTrans, SecondSymbolObjID, Ln1)
                    End If


                    ' If the probe below hits a symbol, the segment moves up (+Y); otherwise it
                    ' moves down. For example, at y=20 with clearance 10 and grid 10, the probe
                    ' sits at y=0, and a clear probe moves the segment to y=10.
                    If LnBottom Then
                        Direction = "TOPTOBOTTOM"
                    Else
                        Direction = "BOTTOMTOTOP"
                    End If
                ElseIf Math.Abs(startPoint.X - endPoint.X) < 0.01 Then
                    ' For a vertical segment the probe is placed to the left. A hit moves the
                    ' segment right, and no hit moves it left.
                    Ln1 = New Line(New Point3d(startPoint.X - (SymbolClearance.X + GridSpace.X), startPoint.Y, 0), New Point3d(endPoint.X - (SymbolClearance.X + GridSpace.X), endPoint.Y, 0))
                    Dim LnBottom As Boolean = IsIntersectWithSymbolEntity(acTrans, FirstSymbolObjID, Ln1)
                    If Not LnBottom Then
                        LnBottom = IsIntersectWithSymbolEntity(acTrans, SecondSymbolObjID, Ln1)
                    End If

                    If LnBottom Then
                        Direction = "RIGHTTLEFT"
                    Else
                        Direction = "LEFTTORIGHT"
                    End If

                End If
                If Direction = "BOTTOMTOTOP" Then
                    startPoint = New Point3d(startPoint.X, startPoint.Y - GridSpace.Y, 0)
                    endPoint = New Point3d(endPoint.X, endPoint.Y - GridSpace.Y, 0)
                    ' Growing SymbolClearance by the step pushes the next probe further out when
                    ' the caller calls again with the same variable. This lets repeated shifts
                    ' keep measuring from the new position.
                    SymbolClearance = New Point2d(SymbolClearance.X, SymbolClearance.Y + GridSpace.Y)
                    Return True
                ElseIf Direction = "TOPTOBOTTOM" Then
                    startPoint = New Point3d(startPoint.X, startPoint.Y + GridSpace.Y, 0)
                    endPoint = New Point3d(endPoint.X, endPoint.Y + GridSpace.Y, 0)
                    SymbolClearance = New Point2d(SymbolClearance.X, SymbolClearance.Y + GridSpace.Y)
                    Return True
                ElseIf Direction = "LEFTTORIGHT" Then
                    startPoint = New Point3d(startPoint.X - GridSpace.X, startPoint.Y, 0)
                    endPoint = New Point3d(endPoint.X - GridSpace.X, endPoint.Y, 0)
                    SymbolClearance = New Point2d(SymbolClearance.X + GridSpace.X, SymbolClearance.Y)
                    Return True
                ElseIf Direction = "RIGHTTLEFT" Then
                    startPoint = New Point3d(startPoint.X + GridSpace.X, startPoint.Y, 0)
                    endPoint = New Point3d(endPoint.X + GridSpace.X, endPoint.Y, 0)
                    SymbolClearance = New Point2d(SymbolClearance.X + GridSpace.X, SymbolClearance.Y)
                    Return True
                End If
            End If
        Catch ex As System.Exception
        End Try
    End Function

    Private Function NotLetConnectionsToOverlap1(acTrans As Transaction, FirstSymbolObjID As ObjectId, SecondSymbolObjID As ObjectId, ByRef startPoint As Point3d, ByRef endPoint As Point3d, OriginalConnecioObjID As ObjectId, ConnObjCol As ObjectIdCollection, ByRef SymbolClearance As Point2d)
        Dim Direction As String = String.Empty
        ' Same algorithm as NotLetConnectionsToOverlap, but the step is twice the Clearance field,
        ' raised per axis to GRIDUNIT when snap is on. With snap off, gridSpace1 stays (0,0) and
        ' the doubled clearance is used as is.
        Dim grdsp As Double = Clearance * 2
        Dim grdsp1 As Double = Clearance * 2
        Dim gridSpace1 As Point2d

        If CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("SNAPMODE")) = 1 Then
            Dim gridVal As Object = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("GRIDUNIT")
            gridSpace1 = CType(gridVal, Point2d)
        End If

        If grdsp < gridSpace1.Y Then
            grdsp = gridSpace1.Y
        End If

        If grdsp1 < gridSpace1.X Then
            grdsp1 = gridSpace1.X
        End If

        Try
            Dim ConnLn As New Polyline(2)

            ConnLn.AddVertexAt(0, New Point2d(startPoint.X, startPoint.Y), 0, 0, 0)
            ConnLn.AddVertexAt(1, New Point2d(endPoint.X, endPoint.Y), 0, 0, 0)
            ' When the objsetting field is not set, a default Settings object is created and
            ' cached for the overlap check.
            If objsetting Is Nothing Then
                objsetting = New Settings
            End If
            If PublicFunctions.CheckForOverlappingConnections(ConnLn, ConnObjCol, acTrans, objsetting, OriginalConnecioObjID) Then
                Dim Ln1 As Line
                If Math.Abs(startPoint.Y - endPoint.Y) < 0.01 Then
                    Ln1 = New Line(New Point3d(startPoint.X, startPoint.Y - (SymbolClearance.Y + grdsp), 0), New Point3d(endPoint.X, endPoint.Y - (SymbolClearance.Y + grdsp), 0))
                    Dim LnBottom As Boolean = IsIntersectWithSymbolEntity(acTrans, FirstSymbolObjID, Ln1)
                    If Not LnBottom Then
                        LnBottom = IsIntersectWithSymbolEntity(acTrans, SecondSymbolObjID, Ln1)
                    End If


                    If LnBottom Then
                        Direction = "TOPTOBOTTOM"
                    Else
                        Direction = "BOTTOMTOTOP"
                    End If
                ElseIf Math.Abs(startPoint.X - endPoint.X) < 0.01 Then
                    Ln1 = New Line(New Point3d(startPoint.X - (SymbolClearance.X + grdsp1), startPoint.Y, 0), New Point3d(endPoint.X - (SymbolClearance.X + grdsp1), endPoint.Y, 0))
                    Dim LnBottom As Boolean = IsIntersectWithSymbolEntity(acTrans, FirstSymbolObjID, Ln1)
                    If Not LnBottom Then
                        LnBottom = IsIntersectWithSymbolEntity(acTrans, SecondSymbolObjID, Ln1)
                    End If

                    If LnBottom Then
                        Direction = "RIGHTTLEFT"
                    Else
                        Direction = "LEFTTORIGHT"
                    End If

                End If
                ' Each direction shifts the segment by the axis step and adds the same step to the
                ' clearance, mirroring the grid-based version above.
                If Direction = "BOTTOMTOTOP" Then
                    startPoint = New Point3d(startPoint.X, startPoint.Y - grdsp, 0)
                    endPoint = New Point3d(endPoint.X, endPoint.Y - grdsp, 0)
                    SymbolClearance = New Point2d(SymbolClearance.X, SymbolClearance.Y + grdsp)
                    Return True
                ElseIf Direction = "TOPTOBOTTOM" Then
                    startPoint = New Point3d(startPoint.X, startPoint.Y + grdsp, 0)
                    endPoint = New Point3d(endPoint.X, endPoint.Y + grdsp, 0)
                    SymbolClearance = New Point2d(SymbolClearance.X, SymbolClearance.Y + grdsp)
                    Return True
                ElseIf Direction = "LEFTTORIGHT" Then
                    startPoint = New Point3d(startPoint.X - grdsp1, startPoint.Y, 0)
                    endPoint = New Point3d(endPoint.X - grdsp1, endPoint.Y, 0)
                    SymbolClearance = New Point2d(SymbolClearance.X + grdsp1, SymbolClearance.Y)
                    Return True
                ElseIf Direction = "RIGHTTLEFT" Then
                    startPoint = New Point3d(startPoint.X + grdsp1, startPoint.Y, 0)
                    endPoint = New Point3d(endPoint.X + grdsp1, endPoint.Y, 0)
                    SymbolClearance = New Point2d(SymbolClearance.X + grdsp1, SymbolClearance.Y)
                    Return True
                End If
            End If
        Catch ex As System.Exception
        End Try
    End Function


End Class
