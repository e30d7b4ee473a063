' Draws polylines as connection lines in place of AutoCAD's own drawing. Each polyline drawn in a
' document with an active document open is added to that document's Connections collection. Its
' segments are then redrawn with gaps and half-circle jumpers at crossing points, and filled dots
' are drawn at ends that meet other connections. UpdateSetting copies the document settings into
' the shared fields ConDotRadius, jumpHalfRadius and ShowJumper, which WorldDraw reads on every
' pass. The helper methods scale sizes for polylines inside block definitions, look up the
' Continuous linetype, sort crossing points and adjust the end-dot flags during a jumping-ref
' preview. The grip overrule hands every call to the base class and discards any exception.
Imports System.Data.OleDb
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports HyDrawCAD2024_Utility
Imports Polyline = Autodesk.AutoCAD.DatabaseServices.Polyline

Imports _HyDrawCAD2024_Utility = HyDrawCAD2024_Utility.CUtility
Imports ObdeVex.CGlobal
Imports ObdeVex.CDataSet
Imports ObdeVex.CModelessWnds
Imports ObdeVex.CDrawOverrule


Imports HyDrawCAD.Utility
Imports HyDrawSystem
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Partial Public Class ConnectionsManager
    Implements IExtensionApplication


#Region "New Code "

    Partial Friend Class ConDrawOverrule
        Inherits DrawableOverrule


        ''' <summary>
        ''' Returning True tells AutoCAD this overrule has drawn the entity itself. Each early exit,
        ''' and the outer Catch, falls back to MyBase.WorldDraw, which draws the polyline normally.
        ''' </summary>
        Public Overrides Function WorldDraw(ByVal drawable As Drawable, ByVal wd As WorldDraw) As Boolean
            ' With no active document, nothing is drawn by the overrule.
            If Application.DocumentManager.MdiActiveDocument Is Nothing Then
                Return MyBase.WorldDraw(drawable, wd)
            Else
                ' While a command is running whose upper-cased name is in NonOverrulingCommands,
                ' the entity gets default drawing.
                If Not (Application.DocumentManager.MdiActiveDocument.CommandInProgress = String.Empty) Then
                    If NonOverrulingCommands.Contains(Application.DocumentManager.MdiActiveDocument.CommandInProgress.ToUpperInvariant) Then
                        Return MyBase.WorldDraw(drawable, wd)
                    End If
                End If
                ' Only Polyline entities are handled. A drawable with a null Id is drawn normally,
                ' because every connection lookup below is keyed by ObjectId.
                If Not TypeOf drawable Is Polyline Then
                    Return MyBase.WorldDraw(drawable, wd)
                Else
                    Dim DrawableId As ObjectId = drawable.Id
                    If DrawableId.IsNull Then
                        Return MyBase.WorldDraw(drawable, wd)
                    End If

                    Try
                        Dim mpline As Polyline = CType(drawable, Polyline)
                        ' The document is taken from the polyline's own database, which need not
                        ' be the active document.
                        Dim oDocument As Document = Application.DocumentManager.GetDocument(mpline.Database)
                        ' When the document's UserData holds ModifiedBlockName, only polylines
                        ' whose BlockName matches it get custom drawing.
                        If oDocument.UserData.Contains("ModifiedBlockName") Then
                            Dim ModifiedBlockName As String = oDocument.UserData.Item("ModifiedBlockName")
                            If mpline.BlockName <> ModifiedBlockName Then
                                Return MyBase.WorldDraw(drawable, wd)
                            End If
                        End If
                        ' A polyline with more than 50 vertices is passed to RemoveExtraVertices.
                        ' If that returns True, this pass returns True without drawing anything,
                        ' so the default drawing is suppressed as well.
                        If mpline.NumberOfVertices > 50 Then
                            If RemoveExtraVertices(mpline) = True Then
                                Return True
                            End If
                        End If
                        ' A document with no entry in PerDocConnections gets default drawing.
                        If Not PerDocConnections.ContainsKey(oDocument) Then
                            Return MyBase.WorldDraw(drawable, wd)
                        End If
                        Dim GPConnections As Connections = PerDocConnections.Item(oDocument)
                        ' This transform is applied to the segment end points before WorldLine.
                        ' The arcs and dots below use untransformed points.
                        Dim xform As Matrix3d = wd.Geometry.ModelToWorldTransform
                        ' The first time a polyline is seen it is registered with its start and
                        ' end points. During a trim or break command it is also recorded in
                        ' TrimmedOrBreakedConnLines.
                        If Not GPConnections.Contains(mpline.ObjectId) Then
                            GPConnections.AddConnection(mpline.ObjectId, mpline.StartPoint, mpline.EndPoint)
                            If TrimCommandInProgress Or BreakCommandInProgress Then
                                TrimmedOrBreakedConnLines.Add(mpline, Nothing, Nothing, Nothing)
                            End If
                        End If
                        Dim IntPoints As New Point3dCollection
                        Dim AnnotationIDs As New ObjectIdCollection
                        ' The String.Contains call is a substring test against the pipe-separated
                        ' text, so any command whose name appears inside it skips the intersection
                        ' lookup. In that case, or during a jumping-ref preview, IntPoints stays
                        ' empty and no jumpers are drawn.
                        If (oDocument.CommandInProgress = "") OrElse Not "MOVE|MOVESYMBOL|GRIP_STRETCH|ROTATE|DROPGEOM|STRETCHCON".Contains(oDocument.CommandInProgress.ToUpperInvariant) Then
                            If oDocument.UserData.ContainsKey("JumpingRefPreview") = False Then
                                ' Show Jumper 
                                AnnotationIDs = GPConnections.GetConnectionInfo(mpline, IntPoints)
                            End If
                        End If
                        ' The entry is certain to exist, because AddConnection ran above for an
                        ' unknown id. It is updated and written back to the collection at the end.
                        Dim CurCont As Connection = GPConnections.Item(mpline.ObjectId)
                        Try
                            ' Each annotation id returned by GetConnectionInfo is queued in
                            ' ConnectionsToRegenerate once. This polyline's own id is removed
                            ' because it is being drawn now. Any exception in this bookkeeping is
                            ' discarded so drawing continues.
                            If Not ConnectionsToRegenerate Is Nothing Then

                                For Each item In AnnotationIDs
                                    Dim CurID As ObjectId = item
                                    If Not ConnectionsToRegenerate.Contains(CurID) Then
                                        ConnectionsToRegenerate.Add(CurID)
                                    End If
                                Next
                                If ConnectionsToRegenerate.Contains(mpline.ObjectId) Then
                                    ConnectionsToRegenerate.Remove(mpline.ObjectId)
                                End If
                            End If

                        Catch

                        End Try
                        ' The points are sorted ascending by X for horizontal jumpers and by Y
                        ' otherwise. This must match the segment's start being the lower end
                        ' below, so that the gap points are added in order. Example: crossings at
                        ' X=7 and X=3 on a segment from X=0 to X=10 give SplLines 0, 3-r, 3+r,
                        ' 7-r, 7+r, 10.
                        SortPoints(IntPoints, JumperOnHorzLine)
                        ' Jumpers are placed only on segments parallel to this axis or parallel to
                        ' neither axis (sloped segments). Segments along the other axis are drawn
                        ' plain.
                        Dim LineDirectionToJumper As Vector3d
                        If JumperOnHorzLine = True Then
                            LineDirectionToJumper = New Vector3d(1, 0, 0)
                        Else
                            LineDirectionToJumper = New Vector3d(0, 1, 0)
                        End If

                        ' Show Representation of jumper on Joints Below
                        Dim JoinedJumpers As New Point2dCollection


                        ' Detect AutoCAD Breaks and Joints
                        For i As Integer = 0 To mpline.NumberOfVertices - 2 Step 1
                            ' Each pair of consecutive vertices is wrapped in a temporary Line,
                            ' disposed by Using, for point tests. Output is always a straight line
                            ' between the two vertices.
                            Using ln As New Line(mpline.GetPoint3dAt(i), mpline.GetPoint3dAt(i + 1))
                            Dim A As Point3d = ln.StartPoint
                            Dim B As Point3d = ln.EndPoint
                            Dim VecDirLine As Vector3d = A.GetVectorTo(B).GetNormal()
                            Dim isLineWithOutCutOrvertical As Boolean = False
                            If VecDirLine.IsParallelTo(Vector3d.XAxis) = False And VecDirLine.IsParallelTo(Vector3d.YAxis) = False Then
                                isLineWithOutCutOrvertical = True
                            End If
                            ' Without ShowJumper or without crossing points, the Else branch draws
                            ' the segment unchanged.
                            If (VecDirLine.IsParallelTo(LineDirectionToJumper) Or isLineWithOutCutOrvertical) And IntPoints.Count > 0 And ShowJumper Then
                                Dim SplLines As New Point3dCollection
                                ' First Process the Start Point
                                Dim ChkPT As Point3d
                                Dim ExtendTo As Point3d
                                Dim CircleCenter As New Point3dCollection

                                ' The lower end in the sort direction becomes the start.
                                ' VecDirLine is negated when needed so it always points from that
                                ' start toward the other end, which keeps the offsets before and
                                ' after each crossing in travel order.
                                If JumperOnHorzLine Then
                                    If ln.StartPoint.X < ln.EndPoint.X Then
                                        SplLines.Add(ln.StartPoint)
                                    Else
                                        SplLines.Add(ln.EndPoint)
                                        VecDirLine = VecDirLine.Negate
                                    End If
                                Else
                                    If ln.StartPoint.Y < ln.EndPoint.Y Then
                                        SplLines.Add(ln.StartPoint)
                                    Else
                                        SplLines.Add(ln.EndPoint)
                                        VecDirLine = VecDirLine.Negate
                                    End If
                                End If
                                ' jumperSize serves both as the arc radius and as half the gap
                                ' length. A polyline owned by a block other than model space gets
                                ' its size from GetJumperforSubSystem.
                                Dim jumperSize As Double = jumpHalfRadius
                                If SymbolUtilityServices.GetBlockModelSpaceId(mpline.Database) <> mpline.OwnerId Then
                                    jumperSize = GetJumperforSubSystem(mpline, oDocument)
                                End If
                                For Each item In IntPoints
                                    ChkPT = item

                                    ' These Previous conditions will say that Vertical line of breake symbol cannot consider as the connection 
                                    'To other points.
                                    ' If the intersection is a symbol or other item meet the connection on start or end, Don't need to show the 
                                    ' Jumper on that point.
                                    If (ChkPT.IsEqualTo(ln.StartPoint) = False And ChkPT.IsEqualTo(ln.EndPoint) = False) Then
                                        ' Crossings at the segment's own end points are skipped. A
                                        ' crossing counts only if it equals its closest point on
                                        ' this segment after X and Y are rounded to 7 decimals, so
                                        ' crossings on other segments are ignored here. Example:
                                        ' (5, 0.00000001) on (0,0)-(10,0) rounds to (5,0), which
                                        ' matches.
                                        ExtendTo = ln.GetClosestPointTo(ChkPT, False)
                                        ExtendTo = New Point3d(Math.Round(ExtendTo.X, 7), Math.Round(ExtendTo.Y, 7), ExtendTo.Z)
                                        ChkPT = New Point3d(Math.Round(ChkPT.X, 7), Math.Round(ChkPT.Y, 7), ChkPT.Z)
                                        If ExtendTo.IsEqualTo(ChkPT) Then
                                            ' The gap ends lie jumperSize before and after the
                                            ' crossing along VecDirLine. Both are also kept as 2D
                                            ' points in JoinedJumpers.
                                            Dim tmpEndPt As Point3d = ChkPT.TransformBy(Matrix3d.Displacement(VecDirLine.Negate.MultiplyBy(jumperSize)))
                                            Dim tmpStartpt As Point3d = ChkPT.TransformBy(Matrix3d.Displacement(VecDirLine.MultiplyBy(jumperSize)))
                                            SplLines.Add(tmpEndPt)
                                            SplLines.Add(tmpStartpt)
                                            JoinedJumpers.Add(New Point2d(tmpEndPt.X, tmpEndPt.Y))
                                            JoinedJumpers.Add(New Point2d(tmpStartpt.X, tmpStartpt.Y))
                                            CircleCenter.Add(ChkPT)
                                        End If
                                    End If
                                Next
                                ' Finally Process the End Point 
                                If JumperOnHorzLine Then
                                    ' Adding the far end gives SplLines an even count: two end
                                    ' points plus two per accepted crossing, as the pairwise loop
                                    ' below needs.
                                    If ln.StartPoint.X < ln.EndPoint.X Then
                                        SplLines.Add(ln.EndPoint)
                                    Else
                                        SplLines.Add(ln.StartPoint)
                                    End If
                                Else
                                    If ln.StartPoint.Y < ln.EndPoint.Y Then
                                        SplLines.Add(ln.EndPoint)
                                    Else
                                        SplLines.Add(ln.StartPoint)
                                    End If
                                End If

                                ' Draw the Spl Line
                                For J As Integer = 0 To SplLines.Count - 1 Step 2
                                    ' The points are drawn in pairs: start to first gap, gap to
                                    ' gap, last gap to end. The gaps are left open for the arcs.
                                    A = SplLines.Item(J)
                                    Dim pt1 As Point3d = A.TransformBy(xform)
                                    B = SplLines.Item(J + 1)
                                    Dim pt2 As Point3d = B.TransformBy(xform)
                                    wd.Geometry.WorldLine(pt1, pt2)
                                Next
                                ' The arcs are drawn with the Continuous linetype, and the
                                ' previous linetype is restored afterwards.
                                Dim PrevLineType As ObjectId = wd.SubEntityTraits.LineType
                                wd.SubEntityTraits.LineType = getContinuousLineTypeID(oDocument)
                                For K As Integer = 0 To CircleCenter.Count - 1 Step 1
                                    ' Each arc sweeps π from center plus radius times VecDirLine,
                                    ' so it spans exactly one gap. Example: with normal +Z and
                                    ' VecDirLine +X, it goes counterclockwise from the right gap
                                    ' end over the top to the left gap end.
                                    wd.Geometry.CircularArc(CircleCenter.Item(K), jumperSize, mpline.Normal, VecDirLine, Math.PI, ArcType.ArcSimple)
                                Next
                                wd.SubEntityTraits.LineType = PrevLineType
                            Else
                                ' Draw only single Line in case of Other Intersections Not able to vertical Lines for the Breake Lines.
                                A = mpline.GetPoint3dAt(i)
                                ' A plain segment is drawn straight between two vertices.
                                Dim pt1 As Point3d = A.TransformBy(xform)
                                B = mpline.GetPoint3dAt(i + 1)
                                Dim pt2 As Point3d = B.TransformBy(xform)
                                wd.Geometry.WorldLine(pt1, pt2)
                            End If
                            End Using
                        Next
                        ' These copies of the end flags may be cleared by CheckForJumpingRef
                        ' through ByRef. The stored connection is not changed.
                        Dim IsStartConnectToConnection As Boolean = CurCont.isStartContsToConnection
                        Dim IsEndConnectToConnection As Boolean = CurCont.isEndContsToConnection
                        If oDocument.UserData.ContainsKey("JumpingRefPreview") = True Then CheckForJumpingRef(mpline, oDocument, CurCont, IsStartConnectToConnection, IsEndConnectToConnection)
                        ' Filled dots in color 0 (ByBlock) mark ends joined to another connection.
                        ' The fill type and color are restored after.
                        If IsStartConnectToConnection Or IsEndConnectToConnection Then
                            ' Draw Start & End Point circles For Jumpers
                            Dim EndDotRadius As Double = ConDotRadius
                            ' For a polyline inside a block definition, the dot radius comes from
                            ' GetConnectionDotRadiusforSubSystem.
                            If SymbolUtilityServices.GetBlockModelSpaceId(mpline.Database) <> mpline.OwnerId Then
                                EndDotRadius = GetConnectionDotRadiusforSubSystem(mpline, oDocument)
                            End If

                            Dim PrevFillType As FillType = wd.SubEntityTraits.FillType
                            wd.SubEntityTraits.FillType = FillType.FillAlways
                            Dim prevColor As Short = wd.SubEntityTraits.Color
                            wd.SubEntityTraits.Color = CType(0, Short)
                            If IsEndConnectToConnection Then wd.Geometry.Circle(mpline.EndPoint, EndDotRadius, mpline.Normal)
                            If IsStartConnectToConnection Then wd.Geometry.Circle(mpline.StartPoint, EndDotRadius, mpline.Normal)
                            wd.SubEntityTraits.FillType = PrevFillType
                            wd.SubEntityTraits.Color = prevColor
                        End If
                        ' JumperPoints is replaced on every pass with this pass's gap ends. It is
                        ' empty when no jumper was drawn.
                        CurCont.JumperPoints = JoinedJumpers
                        GPConnections.Item(mpline.ObjectId) = CurCont

                        ' Any exception during custom drawing is swallowed, and the code falls
                        ' through to default drawing below.
                        Return True
                    Catch

                    End Try
                    Return MyBase.WorldDraw(drawable, wd)
                End If
            End If
        End Function
        ''' <summary>
        ''' Each flagged end is checked against the polyline it connects to, opened read-only. The
        ''' flag stays set only if the two polylines share an end point (in any pairing, within
        ''' 0.01) and their first intersection is not at an excluded vertex. It is also cleared when
        ''' the other polyline has an interior vertex at that point.
        ''' </summary>
        Private Sub CheckForJumpingRef(ByVal mpline As Polyline, ByVal oDocument As Document, ByVal CurCont As Connection, ByRef isStartConnectToConnection As Boolean, ByRef isEndConnectToConnection As Boolean)
            Dim tr As Transaction = oDocument.TransactionManager.StartTransaction
            Try
                Dim ClashPT As New Point3d()
                ' The same 0.01 tolerance applies to point equality and vector equality.
                Dim tol As New Tolerance(0.01, 0.01)
                ' A zero IntPtr is passed for both marker arguments of IntersectWith.
                Dim ExtendedPts As IntPtr = Nothing
                If (isStartConnectToConnection) Then
                    Dim ID As ObjectId = CurCont.StartConnectedToConnectionID
                    Dim BranchOrContinuationLine As Polyline = CType(tr.GetObject(ID, OpenMode.ForRead), Polyline)
                    Dim IntPoints As New Point3dCollection
                    ' Without a shared end point (in any of the four pairings), no intersection
                    ' test is made and the flag stays as it was.
                    If BranchOrContinuationLine.StartPoint.IsEqualTo(mpline.StartPoint, tol) Or
                       BranchOrContinuationLine.EndPoint.IsEqualTo(mpline.EndPoint, tol) Or
                       BranchOrContinuationLine.StartPoint.IsEqualTo(mpline.EndPoint, tol) Or
                       BranchOrContinuationLine.EndPoint.IsEqualTo(mpline.StartPoint, tol) Then

                        mpline.IntersectWith(BranchOrContinuationLine, Intersect.OnBothOperands, IntPoints, ExtendedPts, ExtendedPts)
                        If IntPoints.Count > 0 Then
                            ClashPT = IntPoints.Item(0)
                            ' Index 0 is skipped, so a clash at mpline's own start keeps the flag.
                            ' Example: mpline (0,0)-(10,0) and a line ending at (10,0) clash at
                            ' vertex 1, so the start flag is cleared.
                            For i As Integer = 1 To mpline.NumberOfVertices - 1 Step 1
                                If mpline.GetPoint3dAt(i).IsEqualTo(ClashPT, tol) Then
                                    isStartConnectToConnection = False
                                    Exit For
                                End If
                            Next
                            If isStartConnectToConnection Then
                                ' Only interior vertices of the other polyline are tested; its
                                ' first and last vertices are excluded.
                                For j As Integer = 1 To BranchOrContinuationLine.NumberOfVertices - 2 Step 1
                                    If BranchOrContinuationLine.GetPoint3dAt(j).IsEqualTo(ClashPT, tol) Then
                                        isStartConnectToConnection = False
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
                If (isEndConnectToConnection) Then
                    Dim ID As ObjectId = CurCont.EndConnectedToConnectionID
                    Dim BranchOrContinuationLine As Polyline = CType(tr.GetObject(ID, OpenMode.ForRead), Polyline)
                    Dim IntPoints As New Point3dCollection
                    If BranchOrContinuationLine.StartPoint.IsEqualTo(mpline.StartPoint, tol) Or
                       BranchOrContinuationLine.EndPoint.IsEqualTo(mpline.EndPoint, tol) Or
                       BranchOrContinuationLine.StartPoint.IsEqualTo(mpline.EndPoint, tol) Or
                       BranchOrContinuationLine.EndPoint.IsEqualTo(mpline.StartPoint, tol) Then

                        mpline.IntersectWith(BranchOrContinuationLine, Intersect.OnBothOperands, IntPoints, ExtendedPts, ExtendedPts)
                        If IntPoints.Count > 0 Then
                            ClashPT = IntPoints.Item(0)
                            ' The end check mirrors the start check but skips the last vertex, so
                            ' a clash exactly at mpline's end point keeps the end flag.
                            For i As Integer = 0 To mpline.NumberOfVertices - 2 Step 1
                                If mpline.GetPoint3dAt(i).IsEqualTo(ClashPT, tol) Then
                                    isEndConnectToConnection = False
                                    Exit For
                                End If
                            Next
                            If isEndConnectToConnection Then
                                For j As Integer = 1 To BranchOrContinuationLine.NumberOfVertices - 2
                                    If BranchOrContinuationLine.GetPoint3dAt(j).IsEqualTo(ClashPT, tol) Then
                                        isEndConnectToConnection = False
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

                ' If an exception occurs, the transaction is aborted, and the flags keep whatever
                ' values had been set before it.
                tr.Commit()
            Catch ex As System.Exception
                tr.Abort()
            Finally
                tr.Dispose()
            End Try

        End Sub
        ''' <summary>
        ''' The three values read from the document's Settings through ReadData apply to every later
        ''' WorldDraw. Until this runs, the fields keep their earlier values.
        ''' </summary>
        Public Sub UpdateSetting(acDocument As Document)
            Dim sargs As Settings
            sargs = _HyDrawCAD2024_Utility.ReadData(acDocument)
            ConDotRadius = sargs.ConnectorSize
            jumpHalfRadius = sargs.JumperRadius
            ShowJumper = sargs.JumperOnIntersection
        End Sub
        ''' <summary>
        ''' The global ConDotRadius is returned unchanged unless the running command name contains
        ''' INSERTSYMBOL or INSERTSUBSYS. In that case it is divided by the X scale of the first
        ''' reference to the owning block, or, with no references, by Database.Userr1 when that is
        ''' non-zero. Example: radius 2 with reference scale 4 gives 0.5.
        ''' </summary>
        Private Function GetConnectionDotRadiusforSubSystem(mPline As Polyline, acDocument As Document) As Double
            Dim ConConDotRadius As Double = ConDotRadius
            If acDocument.CommandInProgress.ToUpperInvariant.Contains("INSERTSYMBOL") Or acDocument.CommandInProgress.ToUpperInvariant.Contains("INSERTSUBSYS") Then
                Using ourTR As OpenCloseTransaction = acDocument.TransactionManager.StartOpenCloseTransaction
                    Try
                        Dim ourBT As BlockTable = CType(ourTR.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead), BlockTable)
                        Dim ourBTR As BlockTableRecord = CType(ourTR.GetObject(mPline.OwnerId, OpenMode.ForRead), BlockTableRecord)
                        Dim brRefIds As ObjectIdCollection = ourBTR.GetBlockReferenceIds(True, False)
                        If brRefIds.Count > 0 Then
                            Dim bref As BlockReference = CType(ourTR.GetObject(brRefIds.Item(0), OpenMode.ForRead), BlockReference)
                            Dim scale As Double = bref.ScaleFactors.X
                            ConConDotRadius = ConDotRadius / scale
                        Else
                            If ourBTR.Database.Userr1 <> 0 Then
                                ConConDotRadius = ConDotRadius / ourBTR.Database.Userr1
                            End If

                        End If
                        ourTR.Commit()
                    Catch
                        ourTR.Abort()
                    End Try
                End Using
            End If
            ' If the transaction failed, the value computed before the failure is returned.
            Return ConConDotRadius
        End Function
        ''' <summary>
        ''' The command-name test is the same as for the dot radius. When references exist,
        ''' jumpHalfRadius is kept as is; only when there are none and Userr1 is non-zero is it
        ''' divided by Userr1.
        ''' </summary>
        Private Function GetJumperforSubSystem(mPline As Polyline, acDocument As Document) As Double
            Dim JumperforSubsystem As Double = jumpHalfRadius
            If acDocument.CommandInProgress.ToUpperInvariant.Contains("INSERTSYMBOL") Or acDocument.CommandInProgress.ToUpperInvariant.Contains("INSERTSUBSYS") Then
                Using ourTR As OpenCloseTransaction = acDocument.TransactionManager.StartOpenCloseTransaction
                    Try
                        Dim ourBT As BlockTable = CType(ourTR.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead), BlockTable)
                        Dim ourBTR As BlockTableRecord = CType(ourTR.GetObject(mPline.OwnerId, OpenMode.ForRead), BlockTableRecord)
                        Dim brRefIds As ObjectIdCollection = ourBTR.GetBlockReferenceIds(True, False)
                        If brRefIds.Count > 0 Then
                        Else
                            If ourBTR.Database.Userr1 <> 0 Then
                                JumperforSubsystem = JumperforSubsystem / ourBTR.Database.Userr1
                            End If

                        End If
                        ourTR.Commit()
                    Catch
                        ourTR.Abort()
                    End Try
                End Using
            End If
            Return JumperforSubsystem
        End Function
        ''' <summary>
        ''' Disposal is passed straight to the base overrule.
        ''' </summary>
        Protected Overrides Sub Dispose(A_1 As Boolean)
            MyBase.Dispose(A_1)

        End Sub
        ''' <summary>
        ''' If the Continuous lookup throws, the transaction is aborted and the default ObjectId is
        ''' returned.
        ''' </summary>
        Private Function getContinuousLineTypeID(ByVal acDocument As Document) As ObjectId
            Dim ContinuousID As ObjectId
            Using acTransMid As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                Try
                    Dim oLinetypeTable As LinetypeTable = CType(acTransMid.GetObject(acDocument.Database.LinetypeTableId, OpenMode.ForRead), LinetypeTable)
                    ContinuousID = oLinetypeTable.Item("Continuous")
                    acTransMid.Commit()
                Catch
                    acTransMid.Abort()
                End Try
            End Using
            Return ContinuousID
        End Function
        ''' <summary>
        ''' The points are sorted in place, ascending by X or by Y, by swapping each pair that is
        ''' out of order, which takes quadratic time. A collection with zero or one point is left
        ''' unchanged.
        ''' </summary>
        Private Sub SortPoints(ByRef IntPoints As Point3dCollection, ByVal SortByX As Boolean)
            For i As Integer = 0 To IntPoints.Count - 1
                For J As Integer = i + 1 To IntPoints.Count - 1
                    If SortByX Then
                        If IntPoints(i).X > IntPoints(J).X Then
                            Dim TmPt As Point3d = IntPoints(i)
                            IntPoints(i) = IntPoints(J)
                            IntPoints(J) = TmPt
                        End If
                    Else
                        If IntPoints(i).Y > IntPoints(J).Y Then
                            Dim TmPt As Point3d = IntPoints(i)
                            IntPoints(i) = IntPoints(J)
                            IntPoints(J) = TmPt
                        End If
                    End If
                Next
            Next
        End Sub
    End Class


    Partial Friend Class ConGripOverrule
        Inherits GripOverrule

        Dim ConObjID As ObjectId
        Dim ConnectedLineHandles As Collection
        Private _gripDict As Dictionary(Of String, Point3dCollection) = New Dictionary(Of String, Point3dCollection)()
        ''' <summary>
        ''' The base grip points are returned. An exception is discarded, leaving gripPoints with
        ''' whatever the base had added.
        ''' </summary>
        Public Overrides Sub GetGripPoints(ByVal entity As Entity, ByVal gripPoints As Point3dCollection, ByVal snapModes As IntegerCollection, ByVal geometryIds As IntegerCollection)
            Try
                MyBase.GetGripPoints(entity, gripPoints, snapModes, geometryIds)
            Catch ex As System.Exception

            End Try
        End Sub

        ''' <summary>
        ''' The stretch points come from the base, and exceptions are discarded in the same way.
        ''' </summary>
        Public Overrides Sub GetStretchPoints(ByVal entity As Entity, ByVal stretchPoints As Point3dCollection)
            Try

                MyBase.GetStretchPoints(entity, stretchPoints)
            Catch ex As System.Exception

            End Try
        End Sub

        ''' <summary>
        ''' The move is handed to the base. An exception from the base is discarded, so the caller
        ''' sees no error.
        ''' </summary>
        Public Overrides Sub MoveGripPointsAt(ByVal entity As Entity, ByVal indices As IntegerCollection, ByVal offset As Vector3d)
            Try
                MyBase.MoveGripPointsAt(entity, indices, offset)
            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>
        ''' Stretch moves follow the same pattern: base call, and any exception discarded.
        ''' </summary>
        Public Overrides Sub MoveStretchPointsAt(ByVal entity As Entity, ByVal indices As IntegerCollection, ByVal offset As Vector3d)
            Try
                MyBase.MoveStretchPointsAt(entity, indices, offset)
            Catch ex As System.Exception
            End Try
        End Sub


        ''' <summary>
        ''' The status is passed to the base, and any exception is discarded.
        ''' </summary>
        Public Overrides Sub OnGripStatusChanged(ByVal entity As Entity, ByVal status As GripStatus)
            Try


                If status = GripStatus.GripsToBeDeleted Then
                End If
                MyBase.OnGripStatusChanged(entity, status)
            Catch ex As System.Exception
            End Try
        End Sub


    End Class

#End Region

End Class
