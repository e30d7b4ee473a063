' Builds an orthogonal polyline connection between FirstPoint and SecondPoint in model space and
' files it into the drawing's connection records. initializeVars fills the shared fields (grid
' unit, clearances per unit system, settings, symbol helpers) that CreateConnectionBetweenPoints
' relies on, so it must run first. CreateConnectionBetweenPoints chooses a direction for each end
' and lets RouteSymbolToGrid snap unconnected symbols, which rewrites the FirstPoint and
' SecondPoint fields. It then draws either a straight run or a routed path with clearance stubs,
' cleans and styles the polyline and commits it, and finally runs InsertJROnFly and kink removal
' outside the transaction.
Imports System.Linq
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_InsertSymbol
Imports ObdeVex.ConnectionsManager
Imports HyDrawCAD_JumpingReferance
Imports HyDrawCAD_ObjectsManager
Imports HyDrawCAD2024_Utility

Partial Public Class CreateConnection

    ''' <summary>
    ''' Resets per-connection state and reads drawing settings; the clearances, GRIDUNIT, acDocument
    ''' and helper objects set here are all read by CreateConnectionBetweenPoints.
    ''' </summary>
    Private Sub initializeVars()
        XVector = New Vector3d(1, 0, 0)
        YVector = New Vector3d(0, 1, 0)
        FirstSymbolExtents = New Extents3d
        SecSymbolExtents = New Extents3d
        FirstPoint = New Point3d
        SecondPoint = New Point3d
        isSymbolSelected = False

        ' GRIDUNIT stays the zero point unless snap is on, and RouteToNearestGrid treats the zero
        ' point as no snapping at all.
        GRIDUNIT = New Point2d
        If Application.GetSystemVariable("SNAPMODE") = 1 Then 'Check if Snap is on
            GRIDUNIT = Application.GetSystemVariable("GRIDUNIT") 'Get the 1/8" values
        End If

        acDocument = Application.DocumentManager.MdiActiveDocument
        objutility = New CUtility()
        ObjSettingsutility = CUtility.ReadData(acDocument)
        ObjConnectionConfig = New ConnectionConfig
        objhydrawunits = New HyDrawUnits(acDocument, False)
        oSymProp = New SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)

        ' Clearances are kept in drawing units, so imperial drawings get inch equivalents of the
        ' metric values, e.g. 2 mm / 25.4 = 0.0787 in; Consta is assigned only in this branch.
        If ObjSettingsutility.DrawingUnit = Settings.EnumUnitType.Imperial Then
            SymbolClearance = 0.0683 '1.737 mm converted to inch
            SymbolClearanceWOTol = 0.0787  ' 2mm in inch
            MinimumSymbolClearance = 0.02
            Consta = 25.4
            KinkThreshold = 0.0787  ' 2mm in inch
            DistanceBetweenLines = ObjSettingsutility.DistanceBwLinesIN
        Else
            SymbolClearance = 1.737
            SymbolClearanceWOTol = 2.0
            MinimumSymbolClearance = 0.5
            KinkThreshold = 2.0
            DistanceBetweenLines = ObjSettingsutility.DistanceBwLinesMM
        End If

        With ObjConnectionConfig
            ConLineProps = .ConnectionLines
        End With
    End Sub

    ''' <summary>
    ''' The ByRef extension end points can be shifted by RouteSymbolToGrid when a symbol is snapped
    ''' to the grid, and the caller sees the shifted values.
    ''' </summary>
    Private Sub CreateConnectionBetweenPoints(ByRef SecSymEndPointOfXtension As Point3d, ByRef SecSymsecBPortExtensionline As Line, SecSymSecBPortPosition As Point3d, SecSymSecBPortLocation As String, ByRef blk As BlockReference _
                                             , ByRef isFirstPointOnSICV As Boolean, ByRef isSecondPointOnSICV As Boolean, DrawFirstExtension As Boolean, FirstSymSecBPortPosition As Point3d, FirstSymSecBPortLocation As String, FirstSymObjId As ObjectId, SecondSymObjId As ObjectId, FirstSymEndPointOfXtension As Point3d, FirstSymSecBPortExtensionline As Line)
        Dim conLine As New Polyline() 'The connection is drawn as a polyline (connection line)

        'Get the directions for the pair of points
        Dim FirstPointDirection As Vector3d
        ' Direction per end: outward from the symbol extents for a symbol point, from
        ' GetDirectionForConLine for a point on a connection, otherwise toward the other point.
        If isFirstPointOnSymbol Then
            'get the direction wr to its symbol boundary
            FirstPointDirection = PublicFunctions.GetDirectionWrToSymbol(FirstPoint, FirstSymbolExtents)
        ElseIf isFirstPointOnCon Then
            'get the direction wr to ConnectionLine
            FirstPointDirection = GetDirectionForConLine(FirstPoint, SecondPoint, FirstPointConLineDir)
        Else
            'get the direction wr to other point
            FirstPointDirection = GetDirectionWrToPoints(FirstPoint, SecondPoint)
        End If
        Dim secondPointDirection As Vector3d
        If isSecondPointOnSymbol Then
            'get the direction wr to its symbol boundary
            secondPointDirection = PublicFunctions.GetDirectionWrToSymbol(SecondPoint, SecSymbolExtents)
        ElseIf isSecondPointOnCon Then
            secondPointDirection = GetDirectionForConLine(SecondPoint, FirstPoint, SecondPointConLineDir)
        Else
            ' A free second point paired with an anchored first point takes the perpendicular of
            ' the first direction instead of pointing back at the first point.
            If isFirstPointOnSymbol Or isFirstPointOnCon Then
                'get the direction perpendicular wr first direction  
                secondPointDirection = FirstPointDirection.GetPerpendicularVector
            Else
                'get the direction wr to other point
                secondPointDirection = GetDirectionWrToPoints(SecondPoint, FirstPoint)
            End If
        End If
        ' Copies are taken before RouteSymbolToGrid can move FirstPoint and SecondPoint, so the
        ' terminator checks use the points as picked.
        Dim FirstPointOnSICV = FirstPoint
        Dim SecondPointOnSICV = SecondPoint

        'Check and delete terminator if the new connection point is already connected
        DeleteTerminatorIfConnected(FirstPointOnSICV)
        DeleteTerminatorIfConnected(SecondPointOnSICV)

        ' The lock is released in the Finally block whether the transaction commits or aborts.
        Dim acLckDoc = acDocument.LockDocument

        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try

                'Get all the overlaped connection if first or second symbol is moved
                Dim allMovedSymConlist As ObjectIdCollection = RouteSymbolToGrid(FirstSymObjId, SecondSymObjId, acTrans, isFirstPointOnSICV, FirstSymEndPointOfXtension, isSecondPointOnSICV, SecSymEndPointOfXtension)

                ' Both flags are cleared before the bounds are gathered; they are set again below
                ' and decide whether RemoveUnNecessaryBend runs for each end.
                IsFirstSymConPortOnBoundingBox = False
                IsSecSymConPortOnBoundingBox = False
                FirstSymbolDict = GetSymbolEntitesBounds(acTrans, FirstSymObjId, FirstPoint, SecondPoint, FirstSymbolPortLineVector, IsFirstSymConPortOnBoundingBox)
                SecondSymbolDict = GetSymbolEntitesBounds(acTrans, SecondSymObjId, SecondPoint, FirstPoint, SecondSymbolPortLineVector, IsSecSymConPortOnBoundingBox)

                ' True only when both port vectors are non-zero, the points share X or Y within
                ' 0.001, and the ports are perpendicular or face opposite ways.
                Dim isPortBoxAligned = IsSymbolPortAligned(FirstSymbolPortLineVector, SecondSymbolPortLineVector)

                Dim acBlkTbl As BlockTable
                acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId,
                                                OpenMode.ForWrite)

                Dim acBlkTblRec As BlockTableRecord
                acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                                OpenMode.ForWrite)
                ' Each end point is added twice, giving a zero-length end segment;
                ' RouteConnectionToGrid and RemoveOverlappingWithConnectedCon look for that
                ' doubled vertex at either end.
                Dim vertexIndex As Integer = 0
                conLine.AddVertexAt(vertexIndex, New Point2d(FirstPoint.X, FirstPoint.Y), 0, 0, 0)
                vertexIndex += 1
                ' A straight run is used only when the ports line up and CanBeStraightLine finds
                ' no symbol entity crossed by the direct segment.
                If isPortBoxAligned AndAlso CanBeStraightLine() Then
                    conLine.AddVertexAt(vertexIndex, New Point2d(FirstPoint.X, FirstPoint.Y), 0, 0, 0)
                    vertexIndex += 1
                    conLine.AddVertexAt(vertexIndex, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)
                    vertexIndex += 1
                    conLine.AddVertexAt(vertexIndex, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)
                Else
                    If isFirstPointOnSymbol Then
                        conLine.AddVertexAt(vertexIndex, New Point2d(FirstPoint.X, FirstPoint.Y), 0, 0, 0)
                        vertexIndex += 1

                        ' The stub point is FirstPoint moved along the port vector by
                        ' SymbolClearanceWOTol, e.g. port vector (1,0,0) at (10,5) in a metric
                        ' drawing gives (12,5).
                        Dim FirstSymConPortClearancePoint As Point3d = FirstPoint.TransformBy(Matrix3d.Displacement(FirstSymbolPortLineVector.MultiplyBy(SymbolClearanceWOTol)))
                        conLine.AddVertexAt(vertexIndex, New Point2d(FirstSymConPortClearancePoint.X, FirstSymConPortClearancePoint.Y), 0, 0, 0)
                        vertexIndex += 1
                    Else
                        ' No stub is drawn for a first point that is not on a symbol, and setting
                        ' the flag keeps RemoveUnNecessaryBend off that end.
                        IsFirstSymConPortOnBoundingBox = True
                    End If
                    ' Interior path points are snapped to the grid, and any that equal an end
                    ' point are dropped because the ends are added separately.
                    Dim PointsToCreateConnection As Point2dCollection = GetConnectionPathPoints(FirstPointDirection, secondPointDirection, isFirstPointOnCon Or isSecondPointOnCon)
                    'Move the path points inline with gridunits(1/8" or 2mm)
                    MoveVertexPointsToGrid(PointsToCreateConnection)
                    If PointsToCreateConnection.Contains(New Point2d(FirstPoint.X, FirstPoint.Y)) Then  'If points contains the firstpoint then remove it from list
                        PointsToCreateConnection.Remove(New Point2d(FirstPoint.X, FirstPoint.Y))
                    End If
                    If PointsToCreateConnection.Contains(New Point2d(SecondPoint.X, SecondPoint.Y)) Then  'If points contains the secondpoint then remove it from list
                        PointsToCreateConnection.Remove(New Point2d(SecondPoint.X, SecondPoint.Y))
                    End If
                    If PointsToCreateConnection.Count > 0 Then ' If it contains other points(then add them to the list)
                        For Each pt As Point2d In PointsToCreateConnection
                            conLine.AddVertexAt(vertexIndex, pt, 0, 0, 0)
                            vertexIndex += 1
                        Next
                    End If
                    ' The second end mirrors the first: stub point, then SecondPoint twice; a free
                    ' second point gets one vertex and no stub.
                    If isSecondPointOnSymbol Then
                        Dim secondSymConPortClearancePoint As Point3d = SecondPoint.TransformBy(Matrix3d.Displacement(SecondSymbolPortLineVector.MultiplyBy(SymbolClearanceWOTol)))
                        conLine.AddVertexAt(vertexIndex, New Point2d(secondSymConPortClearancePoint.X, secondSymConPortClearancePoint.Y), 0, 0, 0)
                        vertexIndex += 1
                        conLine.AddVertexAt(vertexIndex, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)
                        vertexIndex += 1
                        conLine.AddVertexAt(vertexIndex, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)
                    Else
                        conLine.AddVertexAt(vertexIndex, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)
                        IsSecSymConPortOnBoundingBox = True
                    End If

                    ' Bends are trimmed only at ends that have a port stub and are not flagged
                    ' SICV.
                    If Not isFirstPointOnSICV And Not IsFirstSymConPortOnBoundingBox Then RemoveUnNecessaryBend(FirstSymbolPortLineVector, conLine, True, 100)
                    If Not isSecondPointOnSICV And Not IsSecSymConPortOnBoundingBox Then RemoveUnNecessaryBend(SecondSymbolPortLineVector, conLine, False, 100)
                    ' When both ends touch the same connection no trimming is done; otherwise each
                    ' end on a connection loses vertices lying on that connection.
                    If FirstLineConnectedTo <> SecondLineConnectedTo Then
                        If isFirstPointOnCon Then
                            RemoveOverlappingWithConnectedCon(True, FirstLineConnectedTo, conLine, acTrans)
                        End If
                        If isSecondPointOnCon Then
                            RemoveOverlappingWithConnectedCon(False, SecondLineConnectedTo, conLine, acTrans)
                        End If
                    End If
                End If
                ' Both branches meet here: segments are forced to right angles and colinear
                ' vertices are merged before styling.
                PublicFunctions.ChangeConnectionToRightAngle(conLine)
                PublicFunctions.RemoveColinearLines(conLine)

                conLine.LayerId = PublicFunctions.GetLayerID(acDocument, acTrans, ConLineLayer)
                conLine.Linetype = ConLineType

                conLine.Color = ConLineColor
                conLine.LineWeight = ConLineWeight

                conLine.LinetypeScale = ConLineLTScale
                PublicFunctions.AddXdataToConnection(acDocument, acTrans, conLine)

                'Add extension lines
                If isFirstPointOnSICV Then
                    DrawExtensionLine(acTrans, FirstSymSecBPortExtensionline, FirstSymEndPointOfXtension, conLine, FirstSymSecBPortLocation, FirstSymObjId)
                End If

                If isSecondPointOnSICV Then
                    DrawExtensionLine(acTrans, SecSymsecBPortExtensionline, SecSymEndPointOfXtension, conLine, SecSymSecBPortLocation, SecondSymObjId)
                End If

                ' Shared port state is cleared here, after the extension lines are drawn, so a
                ' later connection starts without these values.
                SecBportPosition = New Point3d()
                ConnectionToSecBPort = False
                SecBPortObjID = ObjectId.Null
                FBPort = Nothing

                ' conLine gets a real ObjectId only from here on, and CheckIfConnectionOverlap,
                ' the property, join and system-update steps all come after it.
                acBlkTblRec.AppendEntity(conLine)

                acTrans.AddNewlyCreatedDBObject(conLine, True)

                'Check if it overlaps with other lines/connections
                CheckIfConnectionOverlap(FirstSymObjId, SecondSymObjId, conLine, acTrans, allMovedSymConlist)

                Dim oConnProperty As New ConnectionProperties(acDocument)
                ' Settings are read again if the field was cleared since initializeVars.
                If ObjSettingsutility Is Nothing Then ObjSettingsutility = CUtility.ReadData(acDocument)
                oConnProperty.AddConnectionProperties(acTrans, conLine, ConApplication, ConTypeName, ConInternalName, ObjSettingsutility, ActualConnectionType)
                oConnProperty = Nothing

                'Join connection if unMatched entities present 
                Dim objModifyConn As New ModifyConnection
                objModifyConn.CheckJoinConnectionForALine(conLine, ObjSettingsutility)
                objModifyConn = Nothing

                'Update the entity count in data base.csv
                HyDrawObjectsManager.UpdateActiveHyDrawSystem(conLine.ObjectId, Nothing, Nothing)

                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
                If conLine.ObjectId.IsNull Then conLine.Dispose()
                MsgBox(ex.ToString)
                Exit Sub
            Finally
                acLckDoc.Dispose()
            End Try
        End Using
        ' Runs after commit, outside the transaction, on the committed polyline.
        InsertJROnFly(conLine.ObjectId)
        'Remove Kink If Present
        RemoveKinkFromConnectionLine(conLine)
    End Sub

    ''' <summary>
    ''' Acts only when the AutoInsert setting is on; errors inside ClsJumpingReferance are shown in
    ''' a message box, while a failure reading settings is caught silently by the outer Catch.
    ''' </summary>
    Private Sub InsertJROnFly(ByVal ConObjID As ObjectId)
        Try
            If ObjSettingsutility Is Nothing Then ObjSettingsutility = CUtility.ReadData(acDocument)
            Dim AutoInsert As Boolean = ObjSettingsutility.AutoInsert
            If AutoInsert Then
                Try
                    Dim JRobj As New ClsJumpingReferance
                    ' BreakReqd is a shared member and is set False before every CheckFreeEndPoint
                    ' call.
                    ClsJumpingReferance.BreakReqd = False
                    JRobj.CheckFreeEndPoint(ConObjID, Nothing, False, True)
                    JRobj = Nothing
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Deletes conLine vertices lying exactly on the polyline it connects to, found by comparing
    ''' each vertex with its closest point on that polyline, working from the far end toward the
    ''' connected end.
    ''' </summary>
    Private Sub RemoveOverlappingWithConnectedCon(isStartConnected As Boolean, ConnectedToObjID As ObjectId, conLine As Polyline, acTrans As Transaction)
        Try
            If ConnectedToObjID.IsNull Then Exit Sub

            Dim acPoly As Polyline = acTrans.GetObject(ConnectedToObjID, OpenMode.ForRead)

            Dim lineStart As Integer = 0

            If isStartConnected Then
                ' For a start connection index 0 is never checked, nor index 1 when it doubles
                ' index 0; e.g. 6 vertices with v0 = v1 check indexes 5 down to 2.
                If conLine.GetPoint2dAt(0) = conLine.GetPoint2dAt(1) Then lineStart = 1

                ' Walking indexes downward keeps the indexes still to be visited valid after
                ' RemoveVertexAt.
                For ptIndex = conLine.NumberOfVertices - 1 To lineStart + 1 Step -1

                    If acPoly.GetClosestPointTo(conLine.GetPoint3dAt(ptIndex), False) = conLine.GetPoint3dAt(ptIndex) Then
                        conLine.RemoveVertexAt(ptIndex)
                    End If
                Next
            Else
                ' For an end connection the last vertex, or the last two if doubled, are kept;
                ' e.g. 6 vertices with v4 = v5 give lineStart 4 and check 3 down to 0.
                lineStart = conLine.NumberOfVertices - 1
                If conLine.GetPoint2dAt(conLine.NumberOfVertices - 1) = conLine.GetPoint2dAt(conLine.NumberOfVertices - 2) Then lineStart = conLine.NumberOfVertices - 2

                For ptIndex As Integer = lineStart - 1 To 0 Step -1

                    If acPoly.GetClosestPointTo(conLine.GetPoint3dAt(ptIndex), False) = conLine.GetPoint3dAt(ptIndex) Then
                        conLine.RemoveVertexAt(ptIndex)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Snaps interior vertices so each segment follows RouteToGrid relative to its preceding
    ''' vertex, keeping the end vertices fixed.
    ''' </summary>
    Private Sub RouteConnectionToGrid(ByVal Conline As Polyline)

        Dim StartPoint As New Point2d
        Dim EndPoint As New Point2d
        Dim isFirstLineSmall As Boolean = False
        Dim isLastLineSmall As Boolean = False

        ' A doubled end vertex is removed first so it is not counted in the loop bounds, then
        ' restored afterwards.
        If Conline.GetPoint3dAt(0) = Conline.GetPoint3dAt(1) Then
            isFirstLineSmall = True
            Conline.RemoveVertexAt(0)
        End If

        If Conline.GetPoint3dAt(Conline.NumberOfVertices - 1) = Conline.GetPoint3dAt(Conline.NumberOfVertices - 2) Then
            isLastLineSmall = True
            Conline.RemoveVertexAt(Conline.NumberOfVertices - 1)
        End If

        ' Only vertex+1 is rewritten, so with 7 vertices the loop runs 1 to 3 and moves vertices
        ' 2, 3 and 4, leaving 0, 1, 5 and 6 in place.
        For vertices As Integer = 1 To Conline.NumberOfVertices - 4
            StartPoint = Conline.GetPoint2dAt(vertices)
            EndPoint = Conline.GetPoint2dAt(vertices + 1)
            EndPoint = RouteToGrid(EndPoint, StartPoint, True)
            Conline.SetPointAt(vertices + 1, EndPoint)
        Next

        ' The doubled start vertex is re-added only when vertices 0 and 1 now differ.
        If isFirstLineSmall Then
            If Not Conline.GetPoint3dAt(0).Equals(Conline.GetPoint3dAt(1)) Then
                Conline.AddVertexAt(0, Conline.GetPoint2dAt(0), 0, 0, 0)
            End If
        End If

        If isLastLineSmall Then
            If Not Conline.GetPoint3dAt(Conline.NumberOfVertices - 1).Equals(Conline.GetPoint3dAt(Conline.NumberOfVertices - 2)) Then
                Conline.AddVertexAt(Conline.NumberOfVertices, Conline.GetPoint2dAt(Conline.NumberOfVertices - 1), 0, 0, 0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Tests the direct segment against both symbols' entities; the temporary polyline is never
    ''' added to the database and is disposed on both return paths.
    ''' </summary>
    Private Function CanBeStraightLine() As Boolean
        Dim LineFromFirstPointToSecond As New Polyline
        LineFromFirstPointToSecond.AddVertexAt(0, New Point2d(FirstPoint.X, FirstPoint.Y), 0, 0, 0)
        LineFromFirstPointToSecond.AddVertexAt(1, New Point2d(SecondPoint.X, SecondPoint.Y), 0, 0, 0)

        If Not CheckIntersectionWithSymbolEntity(FirstSymbolDict, LineFromFirstPointToSecond, True) Then
            If Not CheckIntersectionWithSymbolEntity(SecondSymbolDict, LineFromFirstPointToSecond, True) Then
                LineFromFirstPointToSecond.Dispose()
                Return True
            End If
        End If

        LineFromFirstPointToSecond.Dispose()
        Return False
    End Function

    ''' <summary>
    ''' A zero port vector means no port direction is known, so the pair is treated as not aligned.
    ''' </summary>
    Private Function IsSymbolPortAligned(FirstSymPortLine As Vector3d, SecondSymPortLine As Vector3d) As Boolean

        If FirstSymPortLine.IsEqualTo(New Vector3d) Then Return False
        If SecondSymPortLine.IsEqualTo(New Vector3d) Then Return False

        Dim vFromSymbolToSearchPoint1 As Vector3d = FirstPoint.GetVectorTo(SecondPoint)
        Dim vFromSymbolToSearchPoint2 As Vector3d
        'Calculate the normal from searchpoint1 to searchpoint2

        vFromSymbolToSearchPoint2 = vFromSymbolToSearchPoint1.GetNormal

        Dim extremeTolValue As Double = 0.001
        Dim tol As New Tolerance(extremeTolValue, extremeTolValue)

        ' Example: points (0,0) and (0,20) share X; ports (0,1) and (0,-1) are parallel and
        ' opposite, giving True, while two (0,1) ports are codirectional, giving False.
        If Abs(FirstPoint.X - SecondPoint.X) < extremeTolValue Or Abs(FirstPoint.Y - SecondPoint.Y) < extremeTolValue Then
            If FirstSymPortLine.IsPerpendicularTo(SecondSymPortLine, tol) Then
                Return True
            ElseIf FirstSymPortLine.IsParallelTo(SecondSymPortLine) Then
                If FirstSymPortLine.IsCodirectionalTo(SecondSymPortLine) Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Snaps a symbol only when it has no connections yet, no StackData xdata and is not a port
    ''' symbol; its picked point goes to the nearest grid point and the block moves by the same
    ''' displacement.
    ''' </summary>
    Private Function RouteSymbolToGrid(FirstSymObjId As ObjectId, SecondSymObjId As ObjectId, acTrans As Transaction, isFirstPointOnSICV As Boolean, ByRef FirstSymSecBPortPosition As Point3d, isSecPointOnSICV As Boolean, ByRef SecSymEndPointOfXtension As Point3d) As ObjectIdCollection

        Dim tempPoint As Point3d
        Dim FirstSymConList As New ObjectIdCollection
        Dim SecSymConList As New ObjectIdCollection

        If Not FirstSymObjId.IsNull Then
            'Is this symbol already moved
            GetAllConnections(acDocument).SelectAllConnectionsinSameSymbol(acDocument, FirstSymObjId, FirstSymConList)
            ' An empty list means the symbol has no connection yet, so moving it cannot pull
            ' existing connections off its ports.
            If FirstSymConList.Count = 0 Then
                Dim acBlkref As BlockReference = acTrans.GetObject(FirstSymObjId, OpenMode.ForWrite)
                Dim acResBuf As ResultBuffer = acBlkref.GetXDataForApplication("StackData")
                If acResBuf Is Nothing AndAlso oSymProp.IsPortSymbol(FirstSymObjId) = False Then
                    tempPoint = FirstPoint
                    FirstPoint = RouteToNearestGrid(FirstPoint)
                    'added for 8892
                    If Not FirstPoint = tempPoint Then
                        ' The same displacement is applied to the extension end point for an SICV
                        ' end, so the extension follows the moved block.
                        Dim disPositionMat = Matrix3d.Displacement(tempPoint.GetVectorTo(FirstPoint))
                        acBlkref.TransformBy(disPositionMat)
                        acBlkref.DowngradeOpen()

                        If isFirstPointOnSICV Then
                            FirstSymSecBPortPosition = FirstSymSecBPortPosition.TransformBy(disPositionMat)
                        End If
                    End If
                    acBlkref.Dispose()
                End If
            End If
        End If

        If Not SecondSymObjId.IsNull Then

            'Is this symbol already moved
            GetAllConnections(acDocument).SelectAllConnectionsinSameSymbol(acDocument, SecondSymObjId, SecSymConList)
            If SecSymConList.Count = 0 Then
                Dim acBlkRef As BlockReference = acTrans.GetObject(SecondSymObjId, OpenMode.ForWrite)
                Dim acResBuf As ResultBuffer = acBlkRef.GetXDataForApplication("StackData")
                If acResBuf Is Nothing AndAlso oSymProp.IsPortSymbol(SecondSymObjId) = False Then
                    tempPoint = SecondPoint
                    SecondPoint = RouteToNearestGrid(SecondPoint)
                    'added for 8892
                    If Not SecondPoint = tempPoint Then
                        Dim disPositionMat = Matrix3d.Displacement(tempPoint.GetVectorTo(SecondPoint))
                        acBlkRef.TransformBy(disPositionMat)
                        acBlkRef.DowngradeOpen()

                        If isSecPointOnSICV Then
                            SecSymEndPointOfXtension = SecSymEndPointOfXtension.TransformBy(disPositionMat)
                        End If
                    End If

                End If
                acBlkRef.Dispose()
            Else
                ' A second symbol that already has connections adds its connection ids to the
                ' returned list, skipping ids already present from the first symbol.
                For Each item As Object In SecSymConList
                    If Not FirstSymConList.Contains(item) Then
                        FirstSymConList.Add(item)
                    End If
                Next
            End If
        End If

        Return FirstSymConList
    End Function

    ''' <summary>
    ''' Returns the point unchanged when snapping is off or the point is already on the grid;
    ''' otherwise returns the nearest of the four surrounding grid corners.
    ''' </summary>
    Private Function RouteToNearestGrid(tempPoint As Point3d) As Point3d

        If GRIDUNIT.Equals(New Point2d) Then 'If gridunit is 0 then return the original point with out modification
            Return tempPoint
        End If

        Dim xValue = GRIDUNIT.X 'Get the X 1/8" value
        Dim yValue = GRIDUNIT.Y 'Get the Y 1/8" value

        ' ((v Mod g) + g) Mod g keeps the remainder in [0, g) for negative values, e.g. -0.5 with
        ' g = 2 gives 1.5; a remainder within 0.01 of 0 or g on both axes counts as on the grid.
        If (((tempPoint.X Mod xValue) + xValue) Mod xValue < 0.01 Or ((tempPoint.X Mod xValue) + xValue) Mod xValue >= xValue - 0.01) And (((tempPoint.Y Mod yValue) + yValue) Mod yValue < 0.01 Or ((tempPoint.Y Mod yValue) + yValue) Mod yValue >= yValue - 0.01) Then
            Return tempPoint 'Return the same point if it already lies on the "Grid" (Ends with 0.0625)
        Else
            'Nearest grid point
            Dim gridPointsList As New Point3dCollection
            Dim minDistance As Double = 1000
            Dim intersectPt As New Point3d

            ' The corners come from Ceiling and Floor of each coordinate rounded to 3 decimals,
            ' with Z set to 0; e.g. grid 2 and (10.03,6) give candidates with X 12 or 10 and Y 6,
            ' and (10,6) is nearest.
            gridPointsList.Add((New Point3d((Ceiling(Math.Round(tempPoint.X, 3) / xValue) * xValue), (Ceiling(Math.Round(tempPoint.Y, 3) / yValue) * yValue), 0)))
            gridPointsList.Add((New Point3d((Ceiling(Math.Round(tempPoint.X, 3) / xValue) * xValue), (Floor(Math.Round(tempPoint.Y, 3) / yValue) * yValue), 0)))
            gridPointsList.Add((New Point3d((Floor(Math.Round(tempPoint.X, 3) / xValue) * xValue), (Ceiling(Math.Round(tempPoint.Y, 3) / yValue) * yValue), 0)))
            gridPointsList.Add((New Point3d((Floor(Math.Round(tempPoint.X, 3) / xValue) * xValue), (Floor(Math.Round(tempPoint.Y, 3) / yValue) * yValue), 0)))

            For Each pt As Point3d In gridPointsList
                If pt.DistanceTo(tempPoint) < minDistance Then
                    minDistance = pt.DistanceTo(tempPoint)
                    intersectPt = pt
                End If
            Next
            Return intersectPt
        End If
    End Function

End Class
