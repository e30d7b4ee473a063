' Reroutes orthogonal connection polylines between a pivot vertex and a target symbol, and slides
' connection ends along the line they attach to. SlideConnectionPoint moves an end only when the
' displaced point stays on the attached line, then hands off to UpdateConnectionVertices, which
' drags the run of vertices sharing the old X or Y. RerouteConnection fills class-level fields
' (FirstPoint, SecondPoint, extents, direction flags, SelPointLine) that GetConnectionPathPoints
' and the other helpers read. It then snaps the returned path to GRIDUNIT through
' MoveVertexPointsToGrid and MovePerpVertexToGrid, splices the path into the polyline and cleans
' up bends and angles inside one transaction. PolyLineJig builds styled preview copies of a
' polyline under construction.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD.Common
Imports HyDrawCAD.Common.UI
Imports HyDrawCAD.ObjectsManager
Imports HyDrawCAD.JumpingReference
Imports HyDrawCAD.Commands
Imports HyDrawCAD.Connections.CONDUITOPTION
Imports HyDrawCAD.Common.LicenseManager
Imports VestLocalization
Imports VestLocalization.Vest_Localization_Class
Imports HyDrawCAD.Connections.CONNECTIONTYPE
Imports HyDrawCAD.ProjectDB
Imports HyDrawCad.LogManager
Imports Autodesk.AutoCAD.Colors
Imports HyDrawCAD.Connections.BreakOperations
Imports HyDrawCAD.CleanDrawing
Imports HyDrawCAD.ControlSymbols
Imports HyDrawCAD.Common.UtilityFunctions
Partial Public Class CreateConnection

    ''' <summary>
    ''' Returns True only after the end has been moved. If the displaced end is off ConnectedLine it
    ''' returns False and leaves the polyline untouched. If anything throws, the Catch falls through
    ''' and the function returns its default False.
    ''' </summary>
    Public Shared Function SlideConnectionPoint(ConnectionLine As Polyline, ConnectedLine As Polyline, vector As Vector3d, fromStart As Boolean) As Boolean
        Try
            ' The moving end is vertex 0 when fromStart is set, otherwise the last vertex. For
            ' example, an end at (10,5) with vector (2,0) is tested at (12,5).
            Dim previewPoint = If(fromStart, ConnectionLine.GetPoint3dAt(0), ConnectionLine.GetPoint3dAt(ConnectionLine.NumberOfVertices - 1))
            Dim newPreviewPoint = previewPoint.TransformBy(Matrix3d.Displacement(vector))

            ' With extend False the closest point lies on ConnectedLine itself. It equals the test
            ' point only when that point already lies on the line, so the end can never leave the
            ' line it is attached to.
            Dim closestPoint As Point3d = ConnectedLine.GetClosestPointTo(newPreviewPoint, False)
            If closestPoint = newPreviewPoint Then
                UpdateConnectionVertices(ConnectionLine, previewPoint, newPreviewPoint, vector, fromStart)
                Return True
            Else
                Return False
            End If
        Catch ex As System.Exception

        End Try
    End Function

    ''' <summary>
    ''' Keeps the connection orthogonal by moving the whole leg attached to the moving end. For an X
    ''' move it walks inward from that end and gives the new X to each consecutive vertex whose X
    ''' matches the old end within 0.001. It stops at the first vertex that differs. Y moves work
    ''' the same way on Y. A vector parallel to neither axis changes nothing. Example:
    ''' (0,0),(0,5),(8,5) with fromStart, old (0,0) and new (3,0) gives (3,0),(3,5),(8,5).
    ''' </summary>
    Private Shared Sub UpdateConnectionVertices(ConnectionLine As Polyline, oldPoint As Point3d, newPoint As Point3d, vector As Vector3d, fromStart As Boolean)
        Try
            If vector.IsParallelTo(Vector3d.XAxis) Then
                If fromStart Then
                    For i As Integer = 0 To ConnectionLine.NumberOfVertices - 1
                        Dim currentPoint = ConnectionLine.GetPoint3dAt(i)
                        If Math.Abs(currentPoint.X - oldPoint.X) < 0.001 Then
                            ConnectionLine.SetPointAt(i, New Point2d(newPoint.X, currentPoint.Y))
                        Else
                            Exit For
                        End If
                    Next

                    PublicFunctions.RemoveColinearLines(ConnectionLine)
                Else
                    ' The end side walks backward from the last vertex, so only the leg touching
                    ' the moved end is dragged.
                    For i As Integer = ConnectionLine.NumberOfVertices - 1 To 0 Step -1
                        Dim currentPoint = ConnectionLine.GetPoint2dAt(i)
                        If Math.Abs(currentPoint.X - oldPoint.X) < 0.001 Then
                            ConnectionLine.SetPointAt(i, New Point2d(newPoint.X, currentPoint.Y))
                        Else
                            Exit For
                        End If
                    Next

                    PublicFunctions.RemoveColinearLines(ConnectionLine)
                End If
            ElseIf vector.IsParallelTo(Vector3d.YAxis) Then
                If fromStart Then
                    For i As Integer = 0 To ConnectionLine.NumberOfVertices - 1
                        Dim currentPoint = ConnectionLine.GetPoint2dAt(i)
                        If Math.Abs(currentPoint.Y - oldPoint.Y) < 0.001 Then
                            ConnectionLine.SetPointAt(i, New Point2d(currentPoint.X, newPoint.Y))
                        Else
                            Exit For
                        End If
                    Next

                    PublicFunctions.RemoveColinearLines(ConnectionLine)
                Else
                    For i As Integer = ConnectionLine.NumberOfVertices - 1 To 0 Step -1
                        Dim currentPoint = ConnectionLine.GetPoint2dAt(i)
                        If Math.Abs(currentPoint.Y - oldPoint.Y) < 0.001 Then
                            ConnectionLine.SetPointAt(i, New Point2d(currentPoint.X, newPoint.Y))
                        Else
                            Exit For
                        End If
                    Next

                    PublicFunctions.RemoveColinearLines(ConnectionLine)
                End If
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Snaps SelPoint onto acPLine and finds the first segment that contains it within 0.001. It
    ''' returns YVector if that segment is vertical and XVector otherwise. The matching segment is
    ''' kept in SelPointLine for the caller, so it is not disposed; every non-matching temporary
    ''' Line is. If no segment matches, or an exception occurs, XVector is returned.
    ''' </summary>
    Private Function GetDirectionForPointForRerouting(acPLine As Polyline, SelPoint As Point3d, isStartPoint As Boolean) As Vector3d
        'Function taken from creating connection
        Try
            Dim ChkTol As New Tolerance(0.001, 0.001)
            SelPoint = acPLine.GetClosestPointTo(SelPoint, False)

            If isStartPoint Then
                ' For a start point the scan runs from the last segment back to the first, with
                ' each segment reversed. A point on a shared vertex therefore resolves to the
                ' segment nearer the polyline's end, while the other branch resolves it to the one
                ' nearer the start.
                For i As Integer = acPLine.NumberOfVertices - 1 To 1 Step -1
                    Dim acLine As New Line(acPLine.GetPoint3dAt(i), acPLine.GetPoint3dAt(i - 1))

                    If acLine.GetClosestPointTo(SelPoint, False).IsEqualTo(SelPoint, ChkTol) Then
                        SelPointLine = acLine
                        Dim ptFirstPoint = acLine.StartPoint
                        Dim vecLineDir = ptFirstPoint.GetVectorTo(acLine.EndPoint)
                        vecLineDir = vecLineDir.GetNormal
                        If vecLineDir.IsParallelTo(YVector, ChkTol) Then
                            Return YVector
                        Else
                            Return XVector
                        End If
                    Else
                        acLine.Dispose()
                    End If
                Next
            Else
                For i As Integer = 0 To acPLine.NumberOfVertices - 2
                    Dim acLine As New Line(acPLine.GetPoint3dAt(i), acPLine.GetPoint3dAt(i + 1))

                    If acLine.GetClosestPointTo(SelPoint, False).IsEqualTo(SelPoint, ChkTol) Then
                        SelPointLine = acLine
                        Dim ptFirstPoint = acLine.StartPoint
                        Dim vecLineDir = ptFirstPoint.GetVectorTo(acLine.EndPoint)
                        vecLineDir = vecLineDir.GetNormal
                        If vecLineDir.IsParallelTo(YVector, ChkTol) Then
                            Return YVector
                        Else
                            Return XVector
                        End If
                    Else
                        acLine.Dispose()
                    End If
                Next
            End If
        Catch ex As System.Exception

        End Try

        Return XVector
    End Function

    ''' <summary>
    ''' Snaps each path vertex to the grid along the segment that reaches it from its predecessor.
    ''' The predecessor is FirstPoint for vertex 0, or the already-snapped previous vertex. A
    ''' vertical segment moves only Y and a horizontal one moves only X, so that segment stays
    ''' orthogonal. A zero GRIDUNIT means no grid and also avoids Mod by zero.
    ''' </summary>
    Private Sub MoveVertexPointsToGrid(ByRef VertexPoints As Point2dCollection)
        If GRIDUNIT.Equals(Point2d.Origin) Then
            Exit Sub
        End If

        Dim iGridUnitX As Double = GRIDUNIT.X
        Dim iGridUnitY As Double = GRIDUNIT.Y
        Dim ptSecondPoint As Point2d
        Dim ptThirdPoint As Point2d
        Dim iCount As Integer = VertexPoints.Count

        For i = 0 To iCount - 1
            ptSecondPoint = VertexPoints.Item(i)

            If i = 0 Then
                ptThirdPoint = New Point2d(FirstPoint.X, FirstPoint.Y)
            Else
                ptThirdPoint = VertexPoints.Item(i - 1)
            End If

            If Math.Abs(ptSecondPoint.X - ptThirdPoint.X) < 0.000001 Then
                ' Adding the unit and taking Mod again gives a remainder in [0, unit) even for
                ' negative coordinates. With unit 10 and Y -3: -3 Mod 10 = -3, then (-3+10) Mod 10
                ' = 7. Since 7 is not below 5, Y moves up by 3 to 0.
                Dim Displacement = ((ptSecondPoint.Y Mod iGridUnitY) + iGridUnitY) Mod iGridUnitY

                If Displacement > 0.000001 Then
                    'move away the point to left/ower side
                    If Displacement < (iGridUnitY / 2) Then
                        VertexPoints.Item(i) = New Point2d(ptSecondPoint.X, ptSecondPoint.Y - Displacement)
                    Else
                        'move away the point to right/upper side
                        Displacement = iGridUnitY - Displacement
                        VertexPoints.Item(i) = New Point2d(ptSecondPoint.X, ptSecondPoint.Y + Displacement)
                    End If

                    'Move the next points which lies with in the displacement distance
                    If i < iCount - 1 Then
                        ' Moving Y bends the following horizontal segment. Later vertices within
                        ' the moved distance are pulled onto the same Y by MovePerpVertexToGrid.
                        MovePerpVertexToGrid(VertexPoints, i + 1, Math.Abs(Displacement), False)
                    End If
                End If

            ElseIf Math.Abs(ptSecondPoint.Y - ptThirdPoint.Y) < 0.000001 Then
                Dim Displacement = ((ptSecondPoint.X Mod iGridUnitX) + iGridUnitX) Mod iGridUnitX

                If Displacement > 0.000001 Then
                    'move away the point to left/ower side
                    If Displacement < (iGridUnitX / 2) Then
                        VertexPoints.Item(i) = New Point2d(ptSecondPoint.X - Displacement, ptSecondPoint.Y)
                    Else
                        'move away the point to right/upper side
                        Displacement = iGridUnitX - Displacement
                        VertexPoints.Item(i) = New Point2d(ptSecondPoint.X + Displacement, ptSecondPoint.Y)
                    End If

                    'Move the next points which lies with in the displacement distance
                    If i < iCount - 1 Then
                        MovePerpVertexToGrid(VertexPoints, i + 1, Math.Abs(Displacement), True)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The collection is a reference type, so these changes to its items reach the caller despite
    ''' ByVal. From NextIndex on, each vertex whose Y (or X when isHHorizontal) lies within
    ''' Displacement plus 1e-6 of its predecessor's is set to that coordinate. Farther vertices keep
    ''' theirs. NextIndex must be at least 1 because index i - 1 is read. Example: a vertex snapped
    ''' from Y 12 to 10 (Displacement 2); a next vertex at Y 12 becomes 10, one at Y 30 is left
    ''' alone.
    ''' </summary>
    Private Sub MovePerpVertexToGrid(ByVal VertexPoints As Point2dCollection, ByVal NextIndex As Integer, ByVal Displacement As Double, ByVal isHHorizontal As Boolean)
        For i = NextIndex To VertexPoints.Count - 1
            'Move the perpendicular points so that they should be ortho polyline
            If Not isHHorizontal Then
                If Math.Abs(VertexPoints.Item(i).Y - VertexPoints.Item(i - 1).Y) <= Displacement + 0.000001 Then
                    VertexPoints.Item(i) = New Point2d(VertexPoints.Item(i).X, VertexPoints.Item(i - 1).Y)

                    If i < VertexPoints.Count - 1 Then
                        ' After a change, the recursion restarts the check from the following
                        ' vertex. The outer loop also continues, so later vertices can be examined
                        ' more than once; aligning an already aligned vertex changes nothing.
                        MovePerpVertexToGrid(VertexPoints, i + 1, Displacement, isHHorizontal)
                    End If
                End If
            Else
                If Math.Abs(VertexPoints.Item(i).X - VertexPoints.Item(i - 1).X) <= Displacement + 0.000001 Then
                    VertexPoints.Item(i) = New Point2d(VertexPoints.Item(i - 1).X, VertexPoints.Item(i).Y)

                    If i < VertexPoints.Count - 1 Then
                        MovePerpVertexToGrid(VertexPoints, i + 1, Displacement, isHHorizontal)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds ConPline from the pivot vertex to SecondPoint on SymbolConnectedTo. When
    ''' isStartPoint is False, new vertices are inserted after PivotPointVertex; otherwise they are
    ''' inserted at the front of the polyline. SymbolConnectedFrom decides how the first point is
    ''' treated. Nothing means a point on ConPline itself, a Polyline means another connection, and
    ''' any other entity is used as a BlockReference. All edits and the symbol reads share one
    ''' transaction.
    ''' </summary>
    Public Sub RerouteConnection(ConFirstPoint As Point3d, ConSecondPoint As Point3d, ConPline As Polyline,
                                 ByVal SymbolConnectedTo As BlockReference, ByVal PivotPointVertex As Integer, isStartPoint As Boolean, ArePointsAligned As Boolean, Optional ByVal SymbolConnectedFrom As Entity = Nothing)
        Dim isConnectedToOtherConnection As Boolean = False

        ' These class fields are read by GetConnectionPathPoints and the other path helpers, so
        ' they must be set before any of them run.
        FirstPoint = ConFirstPoint
        SecondPoint = ConSecondPoint

        Dim GuideLineLength As Integer = 1000

        Dim ConnectedToConnectionLine As New Polyline

        IsFirstSymConPortOnBoundingBox = False
        IsSecSymConPortOnBoundingBox = False
        Dim oTolerance As New Tolerance(0.01, 0.01)
        Dim vecFirstPointDir, vecSecPointDir As Vector3d

        Dim oSymTrans As Transaction

        ' With no source entity, or a source connection, the first point's extents shrink to that
        ' single point.
        If SymbolConnectedFrom = Nothing Then
            isFirstPointOnCon = True
            FirstSymbolExtents = New Extents3d(FirstPoint, FirstPoint)
        Else
            If TypeOf SymbolConnectedFrom Is Polyline Then
                ConnectedToConnectionLine = SymbolConnectedFrom
                isConnectedToOtherConnection = True
                isFirstPointOnCon = True
                FirstSymbolExtents = New Extents3d(FirstPoint, FirstPoint)
            Else
                ' Any source that is not a Polyline is cast to BlockReference here.
                Dim objFirstEnt As BlockReference = SymbolConnectedFrom
                isFirstPointOnSymbol = True
                FirstSymbolExtents = objFirstEnt.GeometryExtentsBestFit
            End If
        End If

        ' The first direction comes from the symbol's extents, from the attached line when the
        ' point lies on a connection, or from the two points otherwise.
        If isFirstPointOnSymbol Then
            'Get Direction Wr to the object
            vecFirstPointDir = PublicFunctions.GetDirectionWrToSymbol(FirstPoint, FirstSymbolExtents)
        ElseIf isFirstPointOnCon Then
            IsFirstSymConPortOnBoundingBox = False
            If SymbolConnectedFrom Is Nothing Then
                ' With no source entity the direction is taken from ConPline itself; a source
                ' connection is asked through GetDirectionForPoint.
                FirstPointConLineDir = GetDirectionForPointForRerouting(ConPline, FirstPoint, isStartPoint)
            Else
                FirstPointConLineDir = GetDirectionForPoint(SymbolConnectedFrom, FirstPoint)
            End If

            ' FirstPointLine takes whatever SelPointLine holds after the direction call above. For
            ' ConPline, that is the segment matched in GetDirectionForPointForRerouting.
            FirstPointLine = SelPointLine
            ' Get Direction Wr to Line
            If ArePointsAligned Then
                vecFirstPointDir = FirstPointConLineDir
            Else
                vecFirstPointDir = GetDirectionForConLine(FirstPoint, SecondPoint, FirstPointConLineDir)
            End If
        Else
            ' Get Direction Wr to points
            vecFirstPointDir = GetDirectionWrToPoints(FirstPoint, SecondPoint)
        End If

        ' The target is always a symbol, so it always gets the symbol treatment below: doubled end
        ' vertex and clearance offset.
        isSecondPointOnSymbol = True

        SecSymbolExtents = SymbolConnectedTo.GeometryExtentsBestFit
        vecSecPointDir = PublicFunctions.GetDirectionWrToSymbol(SecondPoint, SecSymbolExtents)
        oSymTrans = acDocument.Database.TransactionManager.StartTransaction()
        Try
            ' SecondSymbolPortLineVector and IsSecSymConPortOnBoundingBox are passed in here and
            ' read again below to decide on RemoveUnNecessaryBend.
            SecondSymbolDict = GetSymbolEntitesBounds(oSymTrans, SymbolConnectedTo.ObjectId, SecondPoint, FirstPoint, SecondSymbolPortLineVector, IsSecSymConPortOnBoundingBox)
            ' Reset to empty so that a point or connection source leaves no earlier symbol's
            ' bounds behind.
            FirstSymbolDict = New Dictionary(Of String, Polyline)
            If Not SymbolConnectedFrom = Nothing Then
                If TypeOf SymbolConnectedFrom Is BlockReference Then
                    FirstSymbolDict = GetSymbolEntitesBounds(oSymTrans, SymbolConnectedFrom.ObjectId, FirstPoint, SecondPoint, FirstSymbolPortLineVector, IsFirstSymConPortOnBoundingBox)
                End If
            End If

            ' End branch: PivotPointVertex is advanced before and after each insert, so vertices
            ' are laid down in forward order behind the pivot. With pivot 2, FirstPoint goes to
            ' index 3 and the next vertex to 4. A symbol end repeats FirstPoint as a second
            ' vertex.
            If Not isStartPoint Then
                PivotPointVertex += 1
                ConPline.AddVertexAt(PivotPointVertex, New Point2d(FirstPoint.X, FirstPoint.Y), 0, 0, 0)
                PivotPointVertex += 1
                If isFirstPointOnSymbol Then
                    ConPline.AddVertexAt(PivotPointVertex, New Point2d(FirstPoint.X, FirstPoint.Y), 0, 0, 0)
                    PivotPointVertex += 1
                End If
                Dim ptVertexes As Point2dCollection = GetConnectionPathPoints(vecFirstPointDir, vecSecPointDir, isConnectedToOtherConnection)

                MoveVertexPointsToGrid(ptVertexes)
                'check if the firstpoint and second points are added in path
                If ptVertexes.Contains(New Point2d(FirstPoint.X, FirstPoint.Y)) Then
                    ptVertexes.Remove(New Point2d(FirstPoint.X, FirstPoint.Y))
                End If
                If ptVertexes.Contains(New Point2d(SecondPoint.X, SecondPoint.Y)) Then
                    ptVertexes.Remove(New Point2d(SecondPoint.X, SecondPoint.Y))
                End If
                If ptVertexes.Count > 0 Then
                    Dim oPtVertexesEnumerator As Point2dCollectionEnumerator = ptVertexes.GetEnumerator()
                    Dim ptConVertex As Point2d
                    Do While oPtVertexesEnumerator.MoveNext()
                        ptConVertex = oPtVertexesEnumerator.Current
                        ConPline.AddVertexAt(PivotPointVertex, ptConVertex, 0, 0, 0)
                        PivotPointVertex += 1
                    Loop
                End If
                ' PivotPointVertex is not advanced here; the following increment places the
                ' repeated SecondPoint right after it.
                ConPline.AddVertexAt(PivotPointVertex, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)

                If isSecondPointOnSymbol Then
                    PivotPointVertex += 1
                    ConPline.AddVertexAt(PivotPointVertex, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)
                End If
                PublicFunctions.RemoveColinearLines(ConPline)
                ' The first-side bend is only trimmed for a symbol source whose port is not on its
                ' bounding box. The True and False flags mark which polyline end the port lies at,
                ' and they swap in the start branch because that branch's vertex order is
                ' reversed.
                If IsFirstSymConPortOnBoundingBox = False And Not isFirstPointOnCon Then
                    RemoveUnNecessaryBend(FirstSymbolPortLineVector, ConPline, True, GuideLineLength)
                End If

                If IsSecSymConPortOnBoundingBox = False Then
                    RemoveUnNecessaryBend(SecondSymbolPortLineVector, ConPline, False, GuideLineLength)
                End If
            Else
                ' Start branch: every insert goes to index 0 and pushes earlier ones back. The
                ' finished order therefore runs from SecondPoint through the path in reverse to
                ' FirstPoint, then the original vertices. Example: FirstPoint, then path p1 and
                ' p2, gives p2, p1, FirstPoint, ...
                ConPline.AddVertexAt(0, New Point2d(FirstPoint.X, FirstPoint.Y), 0, 0, 0)

                If isFirstPointOnSymbol Then
                    ' FirstPoint already equals ConFirstPoint, so this doubles the end vertex. The
                    ' next insert puts a point offset from the port by SymbolClearanceWOTol in
                    ' front of both.
                    ConPline.AddVertexAt(0, New Point2d(ConFirstPoint.X, ConFirstPoint.Y), 0, 0, 0)
                    ' Reassigning the ByVal parameter affects only this local copy; FirstPoint
                    ' keeps the port location.
                    ConFirstPoint = ConFirstPoint.TransformBy(Matrix3d.Displacement(FirstSymbolPortLineVector.MultiplyBy(SymbolClearanceWOTol)))
                    ConPline.AddVertexAt(0, New Point2d(ConFirstPoint.X, ConFirstPoint.Y), 0, 0, 0)
                End If

                Dim ptVertexes As Point2dCollection = GetConnectionPathPoints(vecFirstPointDir, vecSecPointDir, isConnectedToOtherConnection)

                MoveVertexPointsToGrid(ptVertexes)
                'check if the firstpoint and second points are added in path
                If ptVertexes.Contains(New Point2d(FirstPoint.X, FirstPoint.Y)) Then
                    ptVertexes.Remove(New Point2d(FirstPoint.X, FirstPoint.Y))
                End If
                If ptVertexes.Contains(New Point2d(SecondPoint.X, SecondPoint.Y)) Then
                    ptVertexes.Remove(New Point2d(SecondPoint.X, SecondPoint.Y))
                End If

                If ptVertexes.Count > 0 Then
                    Dim oPtVertexesEnumerator As Point2dCollectionEnumerator = ptVertexes.GetEnumerator()
                    Dim ptConVertex As Point2d
                    Do While oPtVertexesEnumerator.MoveNext()
                        ptConVertex = oPtVertexesEnumerator.Current
                        ConPline.AddVertexAt(0, ptConVertex, 0, 0, 0)
                    Loop
                End If

                If isSecondPointOnSymbol Then
                    ' Inserted in this order, the polyline starts with SecondPoint twice, then the
                    ' point offset by SymbolClearanceWOTol along the second port's vector, then
                    ' the path.
                    Dim ConSecondPointFrom As Point3d = ConSecondPoint.TransformBy(Matrix3d.Displacement(SecondSymbolPortLineVector.MultiplyBy(SymbolClearanceWOTol)))
                    ConPline.AddVertexAt(0, New Point2d(ConSecondPointFrom.X, ConSecondPointFrom.Y), 0, 0, 0)
                    ConPline.AddVertexAt(0, New Point2d(ConSecondPoint.X, ConSecondPoint.Y), 0, 0, 0)
                    ConPline.AddVertexAt(0, New Point2d(ConSecondPoint.X, ConSecondPoint.Y), 0, 0, 0)
                Else
                    ConPline.AddVertexAt(0, New Point2d(ConSecondPoint.X, ConSecondPoint.Y), 0, 0, 0)
                End If
                PublicFunctions.RemoveColinearLines(ConPline)

                If IsFirstSymConPortOnBoundingBox = False And Not isFirstPointOnCon Then
                    RemoveUnNecessaryBend(FirstSymbolPortLineVector, ConPline, False, GuideLineLength)
                End If

                If IsSecSymConPortOnBoundingBox = False Then
                    RemoveUnNecessaryBend(SecondSymbolPortLineVector, ConPline, True, GuideLineLength)
                End If
            End If

            ' A connection joined to another connection is squared, trimmed by
            ' RemoveBendWhenConnectedToOtherConnection, and then squared again together with every
            ' other case.
            If isConnectedToOtherConnection Then
                '-->Change the connection to 90Deg
                PublicFunctions.ChangeConnectionToRightAngleFoRerouting(ConPline, SymbolClearanceWOTol)
                RemoveBendWhenConnectedToOtherConnection(ConPline, ConnectedToConnectionLine)
            End If
            '-->Change the connection to 90Deg
            PublicFunctions.ChangeConnectionToRightAngleFoRerouting(ConPline, SymbolClearanceWOTol)
            oSymTrans.Commit()
        Catch ex As System.Exception
            ' Any exception aborts the transaction and is not rethrown, so the caller sees no
            ' error.
            oSymTrans.Abort()
        Finally
            oSymTrans.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Removes the detour where a connection runs back along the connection it joins. It works only
    ''' with more than three vertices, and the start end is checked before the end. If the end
    ''' segment is parallel to the segment of ConnectedToLine it touches, vertices up to the
    ''' farthest one lying on ConnectedToLine are cut away. That vertex then becomes the new end.
    ''' </summary>
    Private Sub RemoveBendWhenConnectedToOtherConnection(conPline As Polyline, ConnectedToLine As Polyline)
        If Not conPline.NumberOfVertices > 3 Then
            Exit Sub
        End If
        Dim ConnectionStartPt As Point3d = conPline.StartPoint
        Dim ConnectionEndPt As Point3d = conPline.EndPoint
        Dim ChkTol As New Tolerance(0.01, 0.01)
        Dim IsMidPoint As Boolean = False
        Dim MidPointStartLineVect, MidPointEndLineVect As New Vector3d
        ' One Line is reused as scratch: it is disposed before each replacement and once more at
        ' the end of the method.
        Dim conToLine As New Line
        Dim NewVertexIndexFrom As Integer = 0
        Dim IsMidPointOnCloserEnd As Boolean = False
        If ConnectedToLine.GetClosestPointTo(ConnectionStartPt, False).IsEqualTo(ConnectionStartPt, ChkTol) Then
            ' A doubled start vertex is dropped first so the first segment has a real direction.
            If conPline.GetPoint3dAt(0).IsEqualTo(conPline.GetPoint3dAt(1)) Then
                conPline.RemoveVertexAt(0)
            End If
            MidPointStartLineVect = conPline.GetPoint3dAt(0).GetVectorTo(conPline.GetPoint3dAt(1))
            For i = 0 To ConnectedToLine.NumberOfVertices - 2
                conToLine.Dispose()
                conToLine = New Line(ConnectedToLine.GetPoint3dAt(i), ConnectedToLine.GetPoint3dAt(i + 1))
                If conToLine.GetClosestPointTo(ConnectionStartPt, False).IsEqualTo(ConnectionStartPt, ChkTol) Then
                    MidPointEndLineVect = conToLine.StartPoint.GetVectorTo(conToLine.EndPoint)
                    If MidPointStartLineVect.IsParallelTo(MidPointEndLineVect) Then
                        Dim MidPoint As New Point3d
                        MidPoint = Nothing
                        ' The backward search always succeeds by index 0 at the latest, because
                        ' the start point lies on ConnectedToLine.
                        For MidCnt = conPline.NumberOfVertices - 2 To 0 Step -1
                            MidPoint = conPline.GetPoint3dAt(MidCnt)
                            If ConnectedToLine.GetClosestPointTo(MidPoint, False).IsEqualTo(MidPoint, ChkTol) Then
                                NewVertexIndexFrom = MidCnt
                                Exit For
                            End If
                        Next
                        conPline.AddVertexAt(0, New Point2d(MidPoint.X, MidPoint.Y), 0, 0, 0)
                        ' After the front insert, old vertex k sits at k + 1, so removing index 1
                        ' NewVertexIndexFrom + 1 times deletes old vertices 0 to MidCnt. Example:
                        ' v0 to v5 with MidCnt 3 leaves v3's position, v4, v5.
                        For RemoveCnt = 0 To NewVertexIndexFrom
                            conPline.RemoveVertexAt(1)
                        Next
                        Exit For
                    End If
                End If
            Next
        ElseIf ConnectedToLine.GetClosestPointTo(ConnectionEndPt, False).IsEqualTo(ConnectionEndPt, ChkTol) Then
            ' A doubled end vertex would give a zero-length last segment, so the segment before it
            ' supplies the direction.
            If conPline.GetPoint3dAt(conPline.NumberOfVertices - 1).IsEqualTo(conPline.GetPoint3dAt(conPline.NumberOfVertices - 2)) Then
                MidPointStartLineVect =
                conPline.GetPoint3dAt(conPline.NumberOfVertices - 3).GetVectorTo(conPline.GetPoint3dAt(conPline.NumberOfVertices - 2))
            Else
                MidPointStartLineVect =
                    conPline.GetPoint3dAt(conPline.NumberOfVertices - 2).GetVectorTo(conPline.GetPoint3dAt(conPline.NumberOfVertices - 1))
            End If

            For i = 0 To ConnectedToLine.NumberOfVertices - 2
                conToLine.Dispose()
                conToLine = New Line(ConnectedToLine.GetPoint3dAt(i), ConnectedToLine.GetPoint3dAt(i + 1))
                If conToLine.GetClosestPointTo(ConnectionEndPt, False).IsEqualTo(ConnectionEndPt, ChkTol) Then
                    MidPointEndLineVect = conToLine.StartPoint.GetVectorTo(conToLine.EndPoint)
                    If MidPointStartLineVect.IsParallelTo(MidPointEndLineVect) Then
                        Dim MidPoint As New Point3d
                        MidPoint = Nothing
                        ' This search runs forward from vertex 0 and takes the first vertex of
                        ' conPline lying on ConnectedToLine.
                        For MidCnt = 0 To conPline.NumberOfVertices - 1
                            MidPoint = conPline.GetPoint3dAt(MidCnt)
                            If ConnectedToLine.GetClosestPointTo(MidPoint, False).IsEqualTo(MidPoint, ChkTol) Then
                                NewVertexIndexFrom = MidCnt
                                If MidPoint.IsEqualTo(conToLine.StartPoint, ChkTol) Or MidPoint.IsEqualTo(conToLine.EndPoint, ChkTol) Then
                                    IsMidPointOnCloserEnd = True
                                End If
                                Exit For
                            End If
                        Next
                        ' Inserting before the last vertex and then removing the last vertex
                        ' replaces the end with MidPoint.
                        conPline.AddVertexAt(conPline.NumberOfVertices - 1, New Point2d(MidPoint.X, MidPoint.Y), 0, 0, 0)
                        conPline.RemoveVertexAt(conPline.NumberOfVertices - 1)
                        ' The loop bound is fixed when the loop starts, so index
                        ' NewVertexIndexFrom is removed once for each vertex between it and
                        ' MidPoint. Example: v0 to v5 with MidCnt 2 becomes v0 to v4 plus
                        ' MidPoint; removing index 2 three times leaves v0, v1, MidPoint.
                        For RemoveCnt = NewVertexIndexFrom To conPline.NumberOfVertices - 2
                            conPline.RemoveVertexAt(NewVertexIndexFrom)
                        Next
                        Exit For
                    End If
                End If
            Next
        End If
        conToLine.Dispose()
    End Sub
    Partial Private Class PolyLineJig

        Inherits DrawJig

        ''' <summary>
        ''' The accumulated polyline starts with one vertex at startPoint, styled with the
        ''' connection line type, color and linetype scale. nextPoint is the point GetPolylineToDraw
        ''' appends as the trailing vertex.
        ''' </summary>
        Public Sub New(startPoint As Point3d)

            acPolyline = New Polyline
            acPolyline.SetDatabaseDefaults()
            acPolyline.Linetype = ConLineType
            acPolyline.Color = ConLineColor
            acPolyline.LinetypeScale = ConLineLTScale
            nextPoint = startPoint
            basePoint = nextPoint
            acPolyline.AddVertexAt(0, New Point2d(nextPoint.X, nextPoint.Y), 0, 0, 0)
            oResManager = New ResManager
        End Sub

        ''' <summary>
        ''' Always returns a new polyline and never acPolyline itself. With one vertex it builds a
        ''' two-vertex segment from that vertex to nextPoint. Otherwise it clones acPolyline and
        ''' appends nextPoint after the last vertex.
        ''' </summary>
        Public Function GetPolylineToDraw() As Polyline
            If acPolyline.NumberOfVertices = 1 Then
                Dim tempPolyline As New Polyline
                tempPolyline.SetDatabaseDefaults()
                tempPolyline.Color = ConLineColor
                tempPolyline.Linetype = ConLineType
                tempPolyline.LinetypeScale = ConLineLTScale
                tempPolyline.AddVertexAt(0, acPolyline.GetPoint2dAt(0), 0, 0, 0)
                tempPolyline.AddVertexAt(1, New Point2d(nextPoint.X, nextPoint.Y), 0, 0, 0)
                Return tempPolyline
            Else
                Dim tempPolyline As Polyline
                tempPolyline = acPolyline.Clone
                ' SetDatabaseDefaults comes before the style lines so the connection color, line
                ' type and scale override the defaults.
                tempPolyline.SetDatabaseDefaults()
                tempPolyline.Color = ConLineColor
                tempPolyline.Linetype = ConLineType
                tempPolyline.LinetypeScale = ConLineLTScale
                tempPolyline.AddVertexAt(tempPolyline.NumberOfVertices, New Point2d(nextPoint.X, nextPoint.Y), 0, 0, 0)
                Return tempPolyline
            End If

        End Function

        ''' <summary>
        ''' Exposes the accumulated polyline itself, typed as Object, unlike the copies returned by
        ''' GetPolylineToDraw.
        ''' </summary>
        Public ReadOnly Property Polyline() As Object
            Get
                Return acPolyline
            End Get
        End Property

    End Class

End Class
