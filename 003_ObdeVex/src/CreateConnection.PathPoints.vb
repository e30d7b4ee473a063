' Computes the intermediate vertices of an orthogonal connection polyline between two symbol
' connection points, returned as 2D points in a Point2dCollection. Both routing functions work on
' shared class state: FirstPoint, SecondPoint, the two symbol extents, SymbolClearance and the
' FNewVert/SNewVert fields. GetConnectionPathPoints may overwrite SecondPoint and SymbolClearance.
' Each function tries a fixed sequence of candidate routes and returns the first whose legs pass
' isConnectionPathFree. Candidates are built from points pushed clear of a symbol box
' (GetPointAwayFromSymbol) and from bends found by projecting along an axis (GetProjectedPoint).
' isConnectionPathFree tests legs against the two extents boxes, while
' CheckIntersectionWithSymbolEntity offers a finer test against the symbols' own polylines.
Imports System.Math
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Internal

Imports HyDrawCAD.Commands
Imports HyDrawCAD.SymbolUtilities
Imports HyDrawCAD.Common
Imports HyDrawCAD.CADTables
Imports HyDrawCAD.Tables
Imports Microsoft.VisualBasic.ApplicationServices
Imports HyDrawCAD.DesignNote
Partial Public Class CreateConnection
    ''' <summary>
    ''' Candidates are tried roughly from fewest bends to most, and the first clear one wins, so
    ''' reordering the blocks changes the chosen route. When every candidate is blocked,
    ''' SymbolClearance is halved and the whole search restarts, down to MinimumSymbolClearance.
    ''' After that, a single elbow between FirstPoint and SecondPoint is returned.
    ''' </summary>
    Private Function GetConnectionPathPoints(ByVal FirstPointDir As Vector3d, ByVal SecondPointDir As Vector3d, Optional ByVal ConnectedToOtherCon As Boolean = False) As Point2dCollection

        Dim Con As New Point2dCollection

        ' FNewVert and SNewVert are class fields, reset here and left holding this call's start
        ' and end offset points after it returns.
        FNewVert = Nothing
        SNewVert = Nothing

        ' A zero-size box (MaxPoint equal to MinPoint) means there is nothing to clear, so the
        ' route starts at FirstPoint itself; with ConnectedToOtherCon set, the offset is computed
        ' even for a zero-size box.
        If FirstSymbolExtents.MaxPoint = FirstSymbolExtents.MinPoint And Not ConnectedToOtherCon Then
            FNewVert = FirstPoint
        Else
            FNewVert = GetPointAwayFromBoundingBox(FirstSymbolExtents, FirstPoint, FirstPointDir)
        End If

        ' Same rule for the second end: a zero-size box without ConnectedToOtherCon keeps
        ' SecondPoint as the end vertex.
        If SecSymbolExtents.MaxPoint = SecSymbolExtents.MinPoint And Not ConnectedToOtherCon Then
            SNewVert = SecondPoint
        Else
            SNewVert = GetPointAwayFromBoundingBox(SecSymbolExtents, SecondPoint, SecondPointDir)
        End If

        Dim FirstToSecVector As Autodesk.AutoCAD.Geometry.Vector3d = GetP1ToP2Vector(FirstPointDir)
        Dim SecToFirstVector As Autodesk.AutoCAD.Geometry.Vector3d = GetP2ToP1Vector(SecondPointDir)
        Dim BoxToBoxVector As Autodesk.AutoCAD.Geometry.Vector3d = FirstPoint.GetVectorTo(SecondPoint).GetNormal
        Dim isFirstDirXAxis As Boolean = FirstPointDir.IsParallelTo(XVector)
        Dim isFirstToSecCOD As Boolean = FirstToSecVector.IsCodirectionalTo(FirstPointDir)
        Dim isSecToFirstCod As Boolean = SecToFirstVector.IsCodirectionalTo(SecondPointDir)
        Dim SecondBoxExists As Boolean = False
        Dim FirstBoxExists As Boolean = False

        ' These flags are True when the extents are zero-size, the same case tested above; they
        ' gate the two blocks further down that use the negated-direction offset points.
        If SecSymbolExtents.MaxPoint.IsEqualTo(SecSymbolExtents.MinPoint) Then
            SecondBoxExists = True
        End If

        If FirstSymbolExtents.MaxPoint.IsEqualTo(FirstSymbolExtents.MinPoint) Then
            FirstBoxExists = True
        End If

        Dim SecNewVert, FProjectionPoint, FirstProVert As Point3d
        Dim FirstDispDir, SecDispDir As Vector3d
        Dim FirstNewVert, FirstReqVert, SecReqVert As Point3d

        Dim ClosestPoint As Point3d
        ' When the second end lies on an existing connection line, first try landing directly on
        ' that line. This succeeds if the leg from FNewVert to SecondPoint is clear (P1 equal to
        ' P2 makes it a single-leg test), the line's nearest point lies in the same direction from
        ' FirstPoint as FNewVert, and that point is within SymbolClearance of SecondPoint.
        If isSecondPointOnCon = True Then
            If isConnectionPathFree(FNewVert, FNewVert, SecondPoint) = True Then
                If CanExtendAndConnectToLine(SecondPointLine, FNewVert, FirstPoint, ClosestPoint) = True Then
                    If SecondPoint.DistanceTo(ClosestPoint) <= SymbolClearance Then
                        ' This overwrites the SecondPoint field, which keeps the new value after
                        ' the empty collection is returned.
                        SecondPoint = ClosestPoint
                        Return Con
                    End If
                End If
            End If
        End If

        ' One-bend route: run from FNewVert along FirstPointDir to the point level with SNewVert,
        ' then across. Example: FNewVert (0,5), SNewVert (8,20) and FirstPointDir (0,1) give Cal
        ' 15 and a bend at (0,20).
        FProjectionPoint = GetProjectedPoint(FNewVert, SNewVert, FirstPointDir)
        Dim NewClosestPoint As Point3d
        If isConnectionPathFree(FNewVert, FProjectionPoint, SNewVert) Then
            ' A bend equal to SNewVert means SNewVert already lies on the first direction line, so
            ' no bends are needed.
            If FProjectionPoint.IsEqualTo(SNewVert) Then
                Return Con
            ElseIf FirstPoint.DistanceTo(FNewVert) <= FirstPoint.DistanceTo(FProjectionPoint) Then
                Con.Add(New Point2d(FProjectionPoint.X, FProjectionPoint.Y))
                ' If the leg from the bend to SNewVert already runs along SecondPointDir, SNewVert
                ' is collinear with the final approach and is not added.
                If Not SecondPointDir.IsParallelTo(FProjectionPoint.GetVectorTo(SNewVert)) Then
                    If isSecondPointOnCon = True Then
                        ' With the second end on a connection line, the line's nearest point to
                        ' the bend replaces SNewVert only when it is within SymbolClearance of
                        ' SecondPoint; in every other case SNewVert is kept as the last bend.
                        If CanExtendAndConnectToLine(SecondPointLine, FProjectionPoint, FNewVert, NewClosestPoint) = True Then
                            If SecondPoint.DistanceTo(NewClosestPoint) <= SymbolClearance Then
                                SecondPoint = NewClosestPoint
                            Else
                                Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                            End If
                        Else
                            Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                        End If
                    Else
                        Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                    End If
                End If
                Return Con
            End If
        End If

        Dim FProVertToSecReqVert, FReqVertToSecProVert As Point3d
        ' Offset points computed with the negated end directions, used by the two gated blocks
        ' below.
        FProVertToSecReqVert = GetPointAwayFromBoundingBox(SecSymbolExtents, SecondPoint, SecondPointDir.Negate)
        FReqVertToSecProVert = GetPointAwayFromBoundingBox(FirstSymbolExtents, FirstPoint, FirstPointDir.Negate)

        ' Runs only for zero-size second extents: the same one-bend test as above, aimed at the
        ' negated-direction offset of the second end.
        If SecondBoxExists = True Then
            FProjectionPoint = GetProjectedPoint(FNewVert, FProVertToSecReqVert, FirstPointDir)
            If isConnectionPathFree(FNewVert, FProjectionPoint, FProVertToSecReqVert) = True Then
                If FProjectionPoint.IsEqualTo(FProVertToSecReqVert) = True Then
                    Return Con
                ElseIf FirstPoint.DistanceTo(FNewVert) <= FirstPoint.DistanceTo(FProjectionPoint) Then
                    Con.Add(New Point2d(FProjectionPoint.X, FProjectionPoint.Y))
                    If SecondPointDir.IsParallelTo(FProjectionPoint.GetVectorTo(FProVertToSecReqVert)) = False Then
                        Con.Add(New Point2d(FProVertToSecReqVert.X, FProVertToSecReqVert.Y))
                    End If
                    Return Con
                End If
            End If
        End If

        ' Reverse one-bend route: the bend lies on the line through SNewVert along SecondPointDir,
        ' level with FNewVert, and FNewVert itself is added as the first vertex.
        FProjectionPoint = GetProjectedPoint(SNewVert, FNewVert, SecondPointDir)
        If isConnectionPathFree(FNewVert, FProjectionPoint, SNewVert) = True Then
            If FirstPoint.DistanceTo(FNewVert) <= FirstPoint.DistanceTo(FProjectionPoint) Then
                Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                Con.Add(New Point2d(FProjectionPoint.X, FProjectionPoint.Y))
                Return Con
            End If
        End If

        ' Runs only for zero-size first extents: the reverse one-bend route, starting from the
        ' negated-direction offset of the first end.
        If FirstBoxExists = True Then
            FProjectionPoint = GetProjectedPoint(SNewVert, FReqVertToSecProVert, SecondPointDir)
            If isConnectionPathFree(FReqVertToSecProVert, FProjectionPoint, SNewVert) Then
                If FirstPoint.DistanceTo(FReqVertToSecProVert) <= FirstPoint.DistanceTo(FProjectionPoint) Then
                    Con.Add(New Point2d(FReqVertToSecProVert.X, FReqVertToSecProVert.Y))
                    Con.Add(New Point2d(FProjectionPoint.X, FProjectionPoint.Y))
                    Return Con
                End If
            End If
        End If

        ' Routes around the boxes: each end vertex is pushed past a box edge by
        ' SymbolClearanceWOTol, in the direction picked by GetDirectiontoMoveAwayFromSymbol,
        ' giving FirstNewVert and SecNewVert.
        FirstDispDir = GetDirectiontoMoveAwayFromSymbol(FirstSymbolExtents, FirstToSecVector, FNewVert)
        FirstNewVert = GetPointAwayFromSymbol(FirstSymbolExtents, FirstDispDir, FNewVert)

        SecDispDir = GetDirectiontoMoveAwayFromSymbol(SecSymbolExtents, SecToFirstVector, SNewVert)
        SecNewVert = GetPointAwayFromSymbol(SecSymbolExtents, SecDispDir, SNewVert)

        ' Two-leg candidate whose bend lies on the line through SNewVert along SecDispDir, level
        ' with FNewVert.
        FirstProVert = GetProjectedPoint(SNewVert, FNewVert, SecDispDir)        'from first box to next box

        If isConnectionPathFree(FNewVert, FirstProVert, SNewVert) = True Then

            If SecDispDir.IsParallelTo(FirstPointDir) Then
                Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
            End If
            Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
            Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
            Return Con

        Else
            ' When blocked, a bend is projected on FNewVert's FirstDispDir line, level with
            ' SecNewVert. Its distance is compared with FirstNewVert's to decide which end's
            ' offset to try first.
            FirstProVert = GetProjectedPoint(FNewVert, SecNewVert, FirstDispDir)        'from first box to next to next box
            Dim FNewToFirstProVert, FirstNewVertToSecNewProjVert As Double
            FNewToFirstProVert = FNewVert.DistanceTo(FirstNewVert)
            FirstNewVertToSecNewProjVert = FNewVert.DistanceTo(FirstProVert)
            ' FirstNewVert is nearer: step out to it, then turn toward SNewVert along SecDispDir.
            ' On failure, try the route through SecNewVert.
            If FNewToFirstProVert < FirstNewVertToSecNewProjVert Then
                FirstProVert = GetProjectedPoint(SNewVert, FirstNewVert, SecDispDir) 'from second box to first offset point
                If isConnectionPathFree(SNewVert, FirstProVert, FirstNewVert) Then
                    Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                    Con.Add(New Point2d(FirstNewVert.X, FirstNewVert.Y))
                    Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                    Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                    Return Con
                Else
                    FirstProVert = GetProjectedPoint(FNewVert, SecNewVert, FirstDispDir)    'from first box to next to next offest
                    If isConnectionPathFree(FNewVert, FirstProVert, SecNewVert) Then
                        Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                        Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                        Con.Add(New Point2d(SecNewVert.X, SecNewVert.Y))
                        Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                        Return Con
                    End If
                End If
            Else
                If isConnectionPathFree(FNewVert, FirstProVert, SecNewVert) Then
                    Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                    Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                    ' SecNewVert is dropped when it lies in the same direction from SNewVert as
                    ' the bend, because the last two legs would then form one straight run.
                    If SNewVert.GetVectorTo(SecNewVert).IsCodirectionalTo(SNewVert.GetVectorTo(FirstProVert)) = False Then
                        Con.Add(New Point2d(SecNewVert.X, SecNewVert.Y))
                    End If
                    Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                    Return Con
                End If
            End If

            ' Reached when the branch above finds no clear route. The candidates from here go via
            ' FirstNewVert and then take ever wider detours around the boxes.
            FirstProVert = GetProjectedPoint(SNewVert, FirstNewVert, SecDispDir)        'from second box to first offset point

            If isConnectionPathFree(SNewVert, FirstProVert, FirstNewVert) = True Then

                Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                ' Same collinearity pruning as above, applied at the first end.
                If FNewVert.GetVectorTo(FirstNewVert).IsCodirectionalTo(FNewVert.GetVectorTo(FirstProVert)) = False Then
                    Con.Add(New Point2d(FirstNewVert.X, FirstNewVert.Y))
                End If
                Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                Return Con

            Else
                ' Bend on the line through SecondPoint along SecondPointDir, level with
                ' FirstNewVert; this route appends no SNewVert.
                FirstProVert = GetProjectedPoint(SecondPoint, FirstNewVert, SecondPointDir)
                If isConnectionPathFree(FirstNewVert, FirstProVert, SNewVert) Then
                    Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                    Con.Add(New Point2d(FirstNewVert.X, FirstNewVert.Y))
                    Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                    Return Con
                Else
                    ' FirstReqVert here is a point pushed past the second box on the side opposite
                    ' SecDispDir.
                    FirstReqVert = GetPointAwayFromSymbol(SecSymbolExtents, SecDispDir.Negate, SNewVert)
                    FirstProVert = GetProjectedPoint(FNewVert, FirstReqVert, FirstDispDir)
                    If isConnectionPathFree(FNewVert, FirstProVert, FirstReqVert) Then
                        Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                        Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                        Con.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                        Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                        Return Con
                    Else
                        ' This candidate and the next one begin with the bend itself and omit
                        ' FNewVert.
                        FirstProVert = GetProjectedPoint(FNewVert, SecNewVert, FirstPointDir)
                        If isConnectionPathFree(FNewVert, FirstProVert, SecNewVert) Then
                            Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                            Con.Add(New Point2d(SecNewVert.X, SecNewVert.Y))
                            Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                            Return Con
                        Else
                            FirstProVert = GetProjectedPoint(FNewVert, FirstReqVert, FirstPointDir)
                            If isConnectionPathFree(FNewVert, FirstProVert, FirstReqVert) Then
                                Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                                Con.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                                Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                                Return Con
                            Else
                                ' FirstReqVert is reused for a point pushed past the first box on
                                ' the side opposite FirstDispDir.
                                FirstReqVert = GetPointAwayFromSymbol(FirstSymbolExtents, FirstDispDir.Negate, FNewVert)
                                FirstProVert = GetProjectedPoint(SecondPoint, FirstReqVert, SecondPointDir)
                                If isConnectionPathFree(FirstReqVert, FirstProVert, SNewVert) Then
                                    Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                                    Con.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                                    Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                                    Return Con
                                Else
                                    FirstProVert = GetProjectedPoint(SNewVert, FirstReqVert, SecDispDir)
                                    If isConnectionPathFree(FirstReqVert, FirstProVert, SNewVert) Then
                                        Con.Add(New Point2d(FNewVert.X, FNewVert.Y))
                                        Con.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                                        Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                                        Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                                        Return Con
                                    Else
                                        ' Last geometric candidate: go around the second box along
                                        ' FirstPointDir from SecNewVert; both halves of the detour
                                        ' must be clear.
                                        SecReqVert = GetPointAwayFromSymbol(SecSymbolExtents, FirstPointDir, SecNewVert)
                                        FirstProVert = GetProjectedPoint(FNewVert, SecReqVert, FirstPointDir)
                                        If isConnectionPathFree(SecReqVert, FirstProVert, FNewVert) And isConnectionPathFree(SecReqVert, SecNewVert, SNewVert) = True Then
                                            Con.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                                            Con.Add(New Point2d(SecReqVert.X, SecReqVert.Y))
                                            Con.Add(New Point2d(SecNewVert.X, SecNewVert.Y))
                                            Con.Add(New Point2d(SNewVert.X, SNewVert.Y))
                                            Return Con
                                        Else

                                            ' Every candidate failed, so shrink the clearance and
                                            ' retry the whole search. Example: clearance 10 with
                                            ' minimum 3 retries at 5, then at 3 (2.5 is raised to
                                            ' the minimum); at 3 the Equals test selects the elbow
                                            ' fallback, so the recursion stops. SymbolClearance is
                                            ' a field, so the reduced value persists after this
                                            ' call. The retry passes no third argument, so it runs
                                            ' with ConnectedToOtherCon False.
                                            If SymbolClearance.Equals(MinimumSymbolClearance) = False Then
                                                SymbolClearance = SymbolClearance / 2
                                                If SymbolClearance < MinimumSymbolClearance Then SymbolClearance = MinimumSymbolClearance
                                                Return GetConnectionPathPoints(FirstPointDir, SecondPointDir)
                                            Else
                                                ' Fallback at minimum clearance: one elbow between
                                                ' the raw end points, added only when they are
                                                ' distinct and not already on a common horizontal or
                                                ' vertical line; otherwise the collection is
                                                ' returned empty. The longer run comes first:
                                                ' FirstPoint (0,0) and SecondPoint (10,3) give |dx|
                                                ' 10 > |dy| 3, so the corner is (10,0).
                                                Dim FVertex, SecVertex As Autodesk.AutoCAD.Geometry.Point2d
                                                FVertex = New Autodesk.AutoCAD.Geometry.Point2d(FirstPoint.X, FirstPoint.Y)
                                                SecVertex = New Autodesk.AutoCAD.Geometry.Point2d(SecondPoint.X, SecondPoint.Y)
                                                If FVertex.IsEqualTo(SecVertex) = False Then
                                                    Dim NorVec As Autodesk.AutoCAD.Geometry.Vector2d = FVertex.GetVectorTo(SecVertex).GetNormal
                                                    If NorVec.IsParallelTo(Autodesk.AutoCAD.Geometry.Vector2d.XAxis) = False And NorVec.IsParallelTo(Autodesk.AutoCAD.Geometry.Vector2d.YAxis) = False Then
                                                        If Abs(FVertex.X - SecVertex.X) > Abs(FVertex.Y - SecVertex.Y) Then
                                                            Con.Add(New Point2d(SecVertex.X, FVertex.Y))
                                                        Else
                                                            Con.Add(New Point2d(FVertex.X, SecVertex.Y))
                                                        End If
                                                    End If
                                                End If
                                                Return Con
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Routes from AFirstPoint to ASecondPoint, the ends pushed out by SymbolClearance along their
    ''' directions. If FirstToSecVector and SecToFirstVector are both codirectional with their end
    ''' directions, at most two corners are used. Otherwise candidates are tried in order, split by
    ''' whether those two vectors are parallel.
    ''' </summary>
    Private Function GetSymbolToSymbolParellelConnectionPoints(ByVal FirstPointDir As Vector3d, ByVal SecondPointDir As Vector3d) As Point2dCollection
        Dim AFirstPoint, ASecondPoint As Point3d
        ' Displacement is SymbolClearance times the direction, so a unit direction gives an offset
        ' of exactly SymbolClearance; unlike GetConnectionPathPoints, this ignores the symbol
        ' extents.
        AFirstPoint = FirstPoint.TransformBy(Matrix3d.Displacement(FirstPointDir.MultiplyBy(SymbolClearance)))
        ASecondPoint = SecondPoint.TransformBy(Matrix3d.Displacement(SecondPointDir.MultiplyBy(SymbolClearance)))

        Dim ConnectionPoints As New Point2dCollection
        Dim FirstToSecVector As Vector3d = GetP1ToP2Vector(FirstPointDir)
        Dim SecToFirstVector As Vector3d = GetP2ToP1Vector(SecondPointDir)
        Dim BoxToBoxVector As Vector3d = FirstPoint.GetVectorTo(SecondPoint).GetNormal
        Dim isFirstDirXAxis As Boolean = FirstPointDir.IsParallelTo(XVector)
        Dim isFirstToSecCOD As Boolean = FirstToSecVector.IsCodirectionalTo(FirstPointDir)
        Dim isSecToFirstCod As Boolean = SecToFirstVector.IsCodirectionalTo(SecondPointDir)
        If isFirstToSecCOD = True And isSecToFirstCod = True Then
            ' The direct line from FirstPoint to SecondPoint already runs along FirstToSecVector,
            ' so no bends are needed.
            If FirstToSecVector.IsCodirectionalTo(BoxToBoxVector) Then Return ConnectionPoints
            ' Perpendicular vectors need one corner built from the raw end coordinates. Example:
            ' FirstPoint (0,0), SecondPoint (6,4) and FirstToSecVector along XVector give (6,0).
            If FirstToSecVector.IsPerpendicularTo(SecToFirstVector) Then
                If FirstToSecVector.IsParallelTo(XVector) Then
                    ConnectionPoints.Add(New Point2d(SecondPoint.X, FirstPoint.Y)) 'First Adjustment
                Else
                    ConnectionPoints.Add(New Point2d(FirstPoint.X, SecondPoint.Y))  'First Adjustment
                End If
                Return ConnectionPoints
            Else
                ' Parallel vectors: two corners, the first level with FirstPoint and the second at
                ' ASecondPoint.
                If isFirstDirXAxis Then ConnectionPoints.Add(New Point2d(ASecondPoint.X, FirstPoint.Y)) Else ConnectionPoints.Add(New Point2d(FirstPoint.X, ASecondPoint.Y))
                ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
                Return ConnectionPoints
            End If

        Else

            Dim AdjustmentPoints As New Point2dCollection
            Dim FirstDispDir, SecondDispDir As Vector3d 'Move Point Away from Sym Box
            Dim FirstReqVert, SecNewVert, SecReqVert As Point3d 'Adj Point

            ' FirstReqVert is AFirstPoint pushed past the first box toward FirstDispDir; both
            ' branches below use it.
            FirstDispDir = GetDirectiontoMoveAwayFromSymbol(FirstSymbolExtents, FirstToSecVector, AFirstPoint)
            FirstReqVert = GetPointAwayFromSymbol(FirstSymbolExtents, FirstDispDir, AFirstPoint)

            Dim FirstProVert As Point3d

            ' Non-parallel case: AFirstPoint is added first and stays the first vertex, except in
            ' the branch that removes it with RemoveAt(0).
            If Not FirstToSecVector.IsParallelTo(SecToFirstVector) Then
                ConnectionPoints.Add(New Point2d(AFirstPoint.X, AFirstPoint.Y))
                ' One-bend candidates: the bend is projected along FirstToSecVector first, then
                ' along FirstDispDir.
                FirstProVert = GetProjectedPoint(AFirstPoint, ASecondPoint, FirstToSecVector)
                If isConnectionPathFree(AFirstPoint, FirstProVert, ASecondPoint) Then
                    ConnectionPoints.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                    ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
                    Return ConnectionPoints
                End If

                FirstProVert = GetProjectedPoint(AFirstPoint, ASecondPoint, FirstDispDir)
                If isConnectionPathFree(AFirstPoint, FirstProVert, ASecondPoint) Then
                    ConnectionPoints.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                    ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
                    Return ConnectionPoints
                End If

                ' Detours around the second box: SecNewVert is tried on the SecondDispDir side
                ' first, then on the opposite side.
                SecondDispDir = GetDirectiontoMoveAwayFromSymbol(SecSymbolExtents, SecToFirstVector, ASecondPoint)
                SecNewVert = GetPointAwayFromSymbol(SecSymbolExtents, SecondDispDir, ASecondPoint)
                FirstProVert = GetProjectedPoint(FirstReqVert, SecNewVert, FirstToSecVector)
                If isConnectionPathFree(FirstReqVert, FirstProVert, SecNewVert) Then
                    ConnectionPoints.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                    ConnectionPoints.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                Else
                    SecNewVert = GetPointAwayFromSymbol(SecSymbolExtents, SecondDispDir.Negate, ASecondPoint)
                    FirstProVert = GetProjectedPoint(FirstReqVert, SecNewVert, FirstToSecVector)
                    If isConnectionPathFree(FirstReqVert, FirstProVert, SecNewVert) Then
                        ' When the opposite-side point lies in FirstPointDir, try running straight
                        ' from the raw FirstPoint. On success, AFirstPoint is removed so the route
                        ' starts at that projection.
                        If SecondDispDir.Negate.IsCodirectionalTo(FirstPointDir) Then
                            Dim FirstSecNewVert As Point3d = GetProjectedPoint(FirstPoint, SecNewVert, FirstToSecVector)
                            If isConnectionPathFree(FirstPoint, FirstSecNewVert, SecNewVert) Then
                                ConnectionPoints.RemoveAt(0)
                                ConnectionPoints.Add(New Point2d(FirstSecNewVert.X, FirstSecNewVert.Y))
                                ConnectionPoints.Add(New Point2d(SecNewVert.X, SecNewVert.Y))
                                ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
                            Else
                                ConnectionPoints.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                                ConnectionPoints.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                                ConnectionPoints.Add(New Point2d(SecNewVert.X, SecNewVert.Y))
                                ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
                            End If
                            Return ConnectionPoints
                        Else
                            ConnectionPoints.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                            ConnectionPoints.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                        End If
                    Else
                        ' Neither side worked, so step off the second box sideways (PerpDir) and
                        ' bend to that point along FirstDispDir. If this is blocked, the
                        ' opposite-side variant is added without a further check.
                        SecNewVert = GetPointAwayFromSymbol(SecSymbolExtents, SecondDispDir, ASecondPoint)
                        Dim PerpDir As Vector3d = GetPerpendicularDirection(SecondDispDir, SecNewVert, FirstReqVert)
                        Dim SecPerReqVert As Point3d = GetPointAwayFromSymbol(SecSymbolExtents, PerpDir, SecNewVert)
                        FirstProVert = GetProjectedPoint(AFirstPoint, SecPerReqVert, FirstDispDir)
                        If isConnectionPathFree(SecNewVert, SecPerReqVert, FirstProVert) Then
                            ConnectionPoints.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                            ConnectionPoints.Add(New Point2d(SecPerReqVert.X, SecPerReqVert.Y))
                        Else
                            SecNewVert = GetPointAwayFromSymbol(SecSymbolExtents, SecondDispDir.Negate, ASecondPoint)
                            SecPerReqVert = GetPointAwayFromSymbol(SecSymbolExtents, PerpDir, SecNewVert)
                            FirstProVert = GetProjectedPoint(AFirstPoint, SecPerReqVert, FirstDispDir)
                            ConnectionPoints.Add(New Point2d(FirstProVert.X, FirstProVert.Y))
                            ConnectionPoints.Add(New Point2d(SecPerReqVert.X, SecPerReqVert.Y))
                        End If
                    End If
                End If
                ' Reached by every non-returning branch above: the route ends at SecNewVert and
                ' then ASecondPoint, with SecNewVert holding whichever side was assigned last.
                ConnectionPoints.Add(New Point2d(SecNewVert.X, SecNewVert.Y))
                ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
            Else

                ' Parallel case: candidates go from one bend upward and end with a three-corner
                ' route that is added without any check.
                Dim ProJectionPt As Point3d

                ' The projection starts from the raw FirstPoint, but the clearance test starts
                ' from AFirstPoint.
                ProJectionPt = GetProjectedPoint(FirstPoint, ASecondPoint, FirstToSecVector)
                If isConnectionPathFree(AFirstPoint, ProJectionPt, ASecondPoint) Then
                    ConnectionPoints.Add(New Point2d(ProJectionPt.X, ProJectionPt.Y))
                    ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
                    Return ConnectionPoints
                End If

                ProJectionPt = GetProjectedPoint(SecondPoint, AFirstPoint, SecToFirstVector)
                If isConnectionPathFree(AFirstPoint, ProJectionPt, ASecondPoint) Then
                    ConnectionPoints.Add(New Point2d(AFirstPoint.X, AFirstPoint.Y))
                    ConnectionPoints.Add(New Point2d(ProJectionPt.X, ProJectionPt.Y))
                    Return ConnectionPoints
                End If

                ProJectionPt = GetProjectedPoint(AFirstPoint, ASecondPoint, FirstDispDir)
                If isConnectionPathFree(AFirstPoint, ProJectionPt, ASecondPoint) Then
                    ConnectionPoints.Add(New Point2d(AFirstPoint.X, AFirstPoint.Y))
                    ConnectionPoints.Add(New Point2d(ProJectionPt.X, ProJectionPt.Y))
                    Return ConnectionPoints
                End If

                ' Two-bend routes: first via FirstReqVert, then via a point past the second box
                ' toward FirstDispDir.
                ProJectionPt = GetProjectedPoint(ASecondPoint, FirstReqVert, FirstDispDir)
                If isConnectionPathFree(FirstReqVert, ProJectionPt, ASecondPoint) Then
                    ConnectionPoints.Add(New Point2d(AFirstPoint.X, AFirstPoint.Y))
                    ConnectionPoints.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                    ConnectionPoints.Add(New Point2d(ProJectionPt.X, ProJectionPt.Y))
                    ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
                    Return ConnectionPoints
                End If
                SecReqVert = GetPointAwayFromSymbol(SecSymbolExtents, FirstDispDir, ASecondPoint)
                ProJectionPt = GetProjectedPoint(AFirstPoint, SecReqVert, FirstDispDir)
                If isConnectionPathFree(AFirstPoint, ProJectionPt, SecReqVert) Then
                    ConnectionPoints.Add(New Point2d(AFirstPoint.X, AFirstPoint.Y))
                    ConnectionPoints.Add(New Point2d(ProJectionPt.X, ProJectionPt.Y))
                    ConnectionPoints.Add(New Point2d(SecReqVert.X, SecReqVert.Y))
                    ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
                    Return ConnectionPoints
                End If

                ' SecReqVert starts as whichever point past the second box (opposite or along
                ' FirstDispDir) is nearer FirstReqVert. It is replaced by FirstReqVert's
                ' projection onto ASecondPoint's SecondDispDir line when that leg clears both
                ' boxes (opposite side) or the second box (same side). In the same-side case, a
                ' blocked leg instead moves FirstReqVert level with SecReqVert.
                Dim TSecondVert As Autodesk.AutoCAD.Geometry.Point3d

                TSecondVert = GetPointAwayFromSymbol(SecSymbolExtents, FirstDispDir.Negate, ASecondPoint)
                SecondDispDir = FirstDispDir
                SecReqVert = GetPointAwayFromSymbol(SecSymbolExtents, SecondDispDir, ASecondPoint)
                If FirstReqVert.DistanceTo(SecReqVert) > FirstReqVert.DistanceTo(TSecondVert) Then
                    SecReqVert = TSecondVert

                    ProJectionPt = GetProjectedPoint(ASecondPoint, FirstReqVert, SecondDispDir)
                    If LineIntersectsBox(SecSymbolExtents, FirstReqVert, ProJectionPt) = False And LineIntersectsBox(FirstSymbolExtents, FirstReqVert, ProJectionPt) = False Then
                        SecReqVert = ProJectionPt
                    End If
                Else
                    ProJectionPt = GetProjectedPoint(ASecondPoint, FirstReqVert, SecondDispDir)
                    If LineIntersectsBox(SecSymbolExtents, FirstReqVert, ProJectionPt) = False Then
                        SecReqVert = ProJectionPt
                    Else
                        FirstReqVert = GetProjectedPoint(AFirstPoint, SecReqVert, FirstDispDir)
                    End If
                End If
                ConnectionPoints.Add(New Point2d(AFirstPoint.X, AFirstPoint.Y))
                ConnectionPoints.Add(New Point2d(FirstReqVert.X, FirstReqVert.Y))
                ConnectionPoints.Add(New Point2d(SecReqVert.X, SecReqVert.Y))
                ConnectionPoints.Add(New Point2d(ASecondPoint.X, ASecondPoint.Y))
            End If

            Return ConnectionPoints
        End If
    End Function
    ''' <summary>
    ''' Finds the point of GivenLine nearest Point (extend False, so on the segment itself) and
    ''' reports whether it lies in the same direction from BasePoint as Point does. A null line
    ''' returns False without touching ClosestPoint. If GetClosestPointTo throws, the exception is
    ''' swallowed and ClosestPoint keeps the caller's value, which the direction test then uses.
    ''' </summary>
    Private Function CanExtendAndConnectToLine(ByVal GivenLine As Line, ByVal Point As Point3d, ByVal BasePoint As Point3d, ByRef ClosestPoint As Point3d) As Boolean
        If (GivenLine Is Nothing) Then Return False
        Try
            ClosestPoint = GivenLine.GetClosestPointTo(Point, False)
            'Catching Exception if It Can not find the Closest Point.
        Catch es As System.Exception
        End Try
        Dim BaseToPointVector As Vector3d
        Dim BaseToClosetPointVector As Vector3d
        BaseToPointVector = BasePoint.GetVectorTo(Point).GetNormal
        BaseToClosetPointVector = BasePoint.GetVectorTo(ClosestPoint).GetNormal
        If BaseToClosetPointVector.IsCodirectionalTo(BaseToPointVector) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' True only when neither leg P1-P2 nor P2-P3 is reported by LineIntersectsBox as crossing
    ''' either symbol's extents; passing P1 equal to P2 turns it into a single-leg test.
    ''' </summary>
    Private Function isConnectionPathFree(ByVal P1 As Autodesk.AutoCAD.Geometry.Point3d, ByVal P2 As Autodesk.AutoCAD.Geometry.Point3d, _
                                        ByVal P3 As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        If LineIntersectsBox(FirstSymbolExtents, P1, P2) = False And LineIntersectsBox(SecSymbolExtents, P1, P2) = False Then
            If LineIntersectsBox(FirstSymbolExtents, P2, P3) = False And LineIntersectsBox(SecSymbolExtents, P2, P3) = False Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same two-leg test against the symbols' own polylines: each leg becomes a temporary in-memory
    ''' Polyline, never added to a database, and both are disposed on each return path.
    ''' </summary>
    Private Function isConnectionPathFreeUsingEntity(ByVal P1 As Autodesk.AutoCAD.Geometry.Point3d, ByVal P2 As Autodesk.AutoCAD.Geometry.Point3d, _
                                        ByVal P3 As Autodesk.AutoCAD.Geometry.Point3d) As Boolean
        Dim ConLine1, ConLine2 As Autodesk.AutoCAD.DatabaseServices.Polyline
        ConLine1 = New Polyline
        ConLine2 = New Polyline
        ConLine1.AddVertexAt(0, New Autodesk.AutoCAD.Geometry.Point2d(P1.X, P1.Y), 0, 0, 0)
        ConLine1.AddVertexAt(1, New Autodesk.AutoCAD.Geometry.Point2d(P2.X, P2.Y), 0, 0, 0)
        ConLine2.AddVertexAt(0, New Autodesk.AutoCAD.Geometry.Point2d(P2.X, P2.Y), 0, 0, 0)
        ConLine2.AddVertexAt(1, New Autodesk.AutoCAD.Geometry.Point2d(P3.X, P3.Y), 0, 0, 0)

        If CheckIntersectionWithSymbolEntity(FirstSymbolDict, ConLine1, False) = False AndAlso CheckIntersectionWithSymbolEntity(SecondSymbolDict, ConLine1, False) = False Then
            If CheckIntersectionWithSymbolEntity(FirstSymbolDict, ConLine2, False) = False AndAlso CheckIntersectionWithSymbolEntity(SecondSymbolDict, ConLine2, False) = False Then
                ConLine1.Dispose()
                ConLine2.Dispose()
                Return True
            End If
        End If


        ConLine1.Dispose()
        ConLine2.Dispose()
        Return False
    End Function
    ''' <summary>
    ''' Intersects pl with each polyline in oDict, and any hit on a non-PORT entry returns True.
    ''' Entries whose key contains PORT tolerate up to two points, or up to one when CheckPort is
    ''' set. A null dictionary returns False.
    ''' </summary>
    Private Function CheckIntersectionWithSymbolEntity(ByVal oDict As Dictionary(Of String, Polyline), ByVal pl As Polyline, Optional ByVal CheckPort As Boolean = False) As Boolean
        If oDict Is Nothing Then Return False
        Dim HostEntityP1, HostEntityP2 As IntPtr
        HostEntityP1 = 0
        HostEntityP2 = 0
        For Each pair As KeyValuePair(Of String, Polyline) In oDict
            Dim pts As New Point3dCollection
            ' OnBothOperands counts only points that lie on both curves, not on their extensions;
            ' the two zero IntPtr values fill the graphics-system marker parameters of this
            ' overload.
            pair.Value.IntersectWith(pl, Intersect.OnBothOperands, pts, HostEntityP1, HostEntityP2)

            If pair.Key.Contains("PORT") Then
                If CheckPort Then
                    If pts.Count > 1 Then Return True
                Else
                    If pts.Count > 2 Then Return True
                End If
            ElseIf pts.Count > 0 Then
                Return True
            End If

        Next
        Return False
    End Function
    ''' <summary>
    ''' Projects PointToProject onto the line through OriginPoint along Direction using the dot
    ''' product, so Direction must be a unit vector; a length of 2 places the result four times as
    ''' far. Example: origin (0,0,0), point (5,3,0) and direction (1,0,0) give Cal 5 and the result
    ''' (5,0,0).
    ''' </summary>
    Private Shared Function GetProjectedPoint(ByVal OriginPoint As Autodesk.AutoCAD.Geometry.Point3d, ByVal PointToProject As Autodesk.AutoCAD.Geometry.Point3d, ByVal Direction As Autodesk.AutoCAD.Geometry.Vector3d) As Autodesk.AutoCAD.Geometry.Point3d
        Dim ProjectionPoint As Autodesk.AutoCAD.Geometry.Point3d
        Dim Cal As Double
        Cal = (Direction.X * (PointToProject.X - OriginPoint.X)) + _
        (Direction.Y * (PointToProject.Y - OriginPoint.Y)) + _
        (Direction.Z * (PointToProject.Z - OriginPoint.Z))

        ProjectionPoint = New Autodesk.AutoCAD.Geometry.Point3d((Direction.X * Cal) + OriginPoint.X, _
               (Direction.Y * Cal) + OriginPoint.Y, _
               (Direction.Z * Cal) + OriginPoint.Z)

        Return ProjectionPoint
    End Function
    ''' <summary>
    ''' Pushes Base just past one edge of Box by SymbolClearanceWOTol, keeping Base's other
    ''' coordinate and setting Z to 0. Any direction not parallel to XVector is treated as vertical,
    ''' and anything not codirectional with YVector, diagonals included, goes below MinPoint.Y. A
    ''' zero-size box returns Base unchanged. Example: box (0,0)-(10,5), clearance 2, direction
    ''' codirectional with XVector and Base (3,4) give (12,4,0).
    ''' </summary>
    Private Function GetPointAwayFromSymbol(ByVal Box As Extents3d, ByVal DispDirection As Vector3d, ByVal Base As Point3d) As Point3d
        If Box.MaxPoint.IsEqualTo(Box.MinPoint) Then
            Return Base
        End If
        If DispDirection.IsParallelTo(XVector) Then
            If DispDirection.IsCodirectionalTo(XVector) Then
                Return New Point3d(Box.MaxPoint.X + SymbolClearanceWOTol, Base.Y, 0)
            Else
                Return New Point3d(Box.MinPoint.X - SymbolClearanceWOTol, Base.Y, 0)
            End If
        Else
            If DispDirection.IsCodirectionalTo(YVector) Then
                Return New Point3d(Base.X, Box.MaxPoint.Y + SymbolClearanceWOTol, 0)
            Else
                Return New Point3d(Base.X, Box.MinPoint.Y - SymbolClearanceWOTol, 0)
            End If
        End If
    End Function
End Class
