Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Windows
Imports HyDrawCAD2024_Utility
Partial Public Class CreateConnection
#Region "Global variables"
    Private isFirstPointOnSymbol As Boolean = False
    Private isSecondPointOnSymbol As Boolean = False
    Private isFirstPointOnCon As Boolean = False
    Private isSecondPointOnCon As Boolean = False
    Private ConnectionToSecBPort As Boolean = False
    Private SecBportPosition As Point3d = New Point3d
    Private SecBPortObjID As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Divisor for the 0.3 endpoint tolerance in both extension lookups: Consta 1 gives 0.3 units
    ''' and Consta 2 gives 0.15. A value of 0 makes the Double division infinite, so every line
    ''' would pass the distance test.
    ''' </summary>
    Private Consta As Double = 1
    Private FirstPortName As String = String.Empty
    Private FirstPortOtherName As String = String.Empty
    Private SecBportPositionStr As String = String.Empty
    Private ExtensionLength As Double = 0.0
    Private SelectedObjectID As ObjectId = New ObjectId
    Private ConSelectedObjID As ObjectId = New ObjectId
    Private FirstSymbolDict As Dictionary(Of String, Polyline) = New Dictionary(Of String, Polyline)
    Private SecondSymbolDict As Dictionary(Of String, Polyline) = New Dictionary(Of String, Polyline)
    Private FirstSymbolPortLineVector As Vector3d = New Vector3d
    Private SecondSymbolPortLineVector As Vector3d = New Vector3d
    Private IsFirstSymConPortOnBoundingBox As Boolean = False
    Private IsSecSymConPortOnBoundingBox As Boolean = False

    ''' <summary>
    ''' Makes two passes over the block definition. The first picks the port's stub line. The second
    ''' extends that stub and each definition Line both ways and measures from the port to the first
    ''' intersection reported, mapped to drawing space. Returns 0 when no stub qualifies or no
    ''' intersection is found.
    ''' </summary>
    Private Function FindLengthOfExtensionByIntersection(ByVal acTrans As Transaction, ByVal blk As BlockReference, portPoint As Point3d, ByVal BportPosition As String) As Double
        Dim Length As Double = 0.0
        Dim acPoint As Point3d
        Dim blkTblRec As BlockTableRecord
        blkTblRec = acTrans.GetObject(blk.BlockTableRecord, OpenMode.ForRead)
        ' Open the block table record for read
        Dim acLine As Line = Nothing
        ' A Line qualifies when either transformed end lies within 0.3/Consta of the port and it
        ' runs along the port axis: near-horizontal for LEFTRIGHT, near-vertical for TOPBOTTOM.
        ' Example with Consta 1: port (10,5) and line (10.1,5)-(14,5.2) are 0.1 apart with a Y
        ' difference of 0.2, so the line matches for LEFTRIGHT. The loop does not stop at a match,
        ' so the last qualifying line wins.
        Dim acBlkTblRecEnum As BlockTableRecordEnumerator = blkTblRec.GetEnumerator()
        Do While acBlkTblRecEnum.MoveNext

            ' Open each entity in the block table record for read
            Dim acEnt As DBObject = acTrans.GetObject(acBlkTblRecEnum.Current, OpenMode.ForRead)
            If TypeOf (acEnt) Is Line Then
                Dim acLine1 As Line = TryCast(acEnt, Line)
                Dim pt1 As Point3d = acLine1.StartPoint.TransformBy(blk.BlockTransform)
                Dim pt2 As Point3d = acLine1.EndPoint.TransformBy(blk.BlockTransform)
                ' Lines on ISO_LIN_UNI are never chosen as the stub, but the second pass still
                ' tests them for intersections.
                If (acLine1.Layer <> "ISO_LIN_UNI") Then

                    If (DistanceFromPoint(pt1, portPoint) < 0.3 / Consta) Or (DistanceFromPoint(pt2, portPoint) < 0.3 / Consta) Then
                        If BportPosition.Contains("LEFTRIGHT") Then
                            If Math.Abs(pt1.Y - pt2.Y) <= 0.3 / Consta Then
                                acLine = acLine1
                            End If
                        ElseIf BportPosition.Contains("TOPBOTTOM") Then
                            If Math.Abs(pt1.X - pt2.X) <= 0.3 / Consta Then
                                acLine = acLine1
                            End If

                        End If
                    End If
                End If
            End If
        Loop
        If acLine Is Nothing Then
            Return Length
        End If
        ' The enumerator is re-created because the first one is exhausted. Intersection runs on
        ' untransformed definition geometry, and only the resulting point is mapped through
        ' BlockTransform before measuring. The first Line in definition order that reports any
        ' intersection decides the result, and the stub itself is among the lines tested.
        acBlkTblRecEnum = blkTblRec.GetEnumerator()
        Do While acBlkTblRecEnum.MoveNext
            Dim pEnt1 As DBObject = acTrans.GetObject(acBlkTblRecEnum.Current, OpenMode.ForRead)
            If TypeOf (pEnt1) Is Line Then
                Dim acln As Line = TryCast(pEnt1, Line)
                Dim acPoint3DColl As New Point3dCollection()
                Dim IntPtr As New IntPtr()
                IntPtr = IntPtr.Zero
                acln.IntersectWith(acLine, Intersect.ExtendBoth, acPoint3DColl, IntPtr, IntPtr)
                If acPoint3DColl.Count > 0 Then
                    acPoint = acPoint3DColl(0)
                    acPoint = acPoint.TransformBy(blk.BlockTransform)
                    Length = DistanceFromPoint(acPoint, portPoint)
                    Return Length
                End If
            End If
        Loop
        Return Length
    End Function
    ''' <summary>
    ''' Uses the same stub criteria as FindLengthOfExtensionByIntersection but returns the first
    ''' qualifying line's own Length. That length is measured in block-definition units, so the
    ''' reference's scale is not applied; the result is 0 if no line qualifies.
    ''' </summary>
    Private Function FindLengthOfExtension(ByVal acTrans As Transaction, ByVal blk As BlockReference, portPoint As Point3d, ByVal BportPosition As String) As Double
        Dim Length As Double = 0.0
        Dim blkTblRec As BlockTableRecord
        blkTblRec = acTrans.GetObject(blk.BlockTableRecord, OpenMode.ForRead)
        ' Open the block table record for read
        Dim acBlkTblRecEnum As BlockTableRecordEnumerator = blkTblRec.GetEnumerator()
        Do While acBlkTblRecEnum.MoveNext

            ' Open each entity in the block table record for read
            Dim acEnt As DBObject = acTrans.GetObject(acBlkTblRecEnum.Current, OpenMode.ForRead)

            If TypeOf (acEnt) Is Line Then
                Dim acLine1 As Line = TryCast(acEnt, Line)
                Dim pt1 As Point3d = acLine1.StartPoint.TransformBy(blk.BlockTransform)
                Dim pt2 As Point3d = acLine1.EndPoint.TransformBy(blk.BlockTransform)
                If (acLine1.Layer <> "ISO_LIN_UNI") Then
                    If (DistanceFromPoint(pt1, portPoint) < 0.3 / Consta) Or (DistanceFromPoint(pt2, portPoint) < 0.3 / Consta) Then
                        If BportPosition.Contains("LEFTRIGHT") Then
                            If Math.Abs(pt1.Y - pt2.Y) <= 0.3 / Consta Then
                                Length = acLine1.Length
                                Return Length
                            End If
                        ElseIf BportPosition.Contains("TOPBOTTOM") Then
                            If Math.Abs(pt1.X - pt2.X) <= 0.3 / Consta Then
                                Length = acLine1.Length
                                Return Length
                            End If

                        End If
                    End If
                End If
            End If
        Loop
        Return Length
    End Function
    ''' <summary>
    ''' Returns True as soon as any id in ojbcoll opens as a Polyline, and False for a Nothing or
    ''' empty array. The result depends only on the object types in ojbcoll, so the selection passed
    ''' in decides what counts as near the port.
    ''' </summary>
    Private Function IsPortPointConnected(ByVal acTrans As Transaction, ByVal PortPoint As Point3d, ByVal blk As BlockReference, ByVal ojbcoll() As ObjectId) As Boolean

        Dim con As Boolean = False

        Dim bBoxBlkOutPutMin As New Point3d(PortPoint.X - 3, PortPoint.Y + 3, 0.0) ' Output blk BBox min points
        Dim bBoxBlkOutPutMax As New Point3d(PortPoint.X + 3, PortPoint.Y - 3, 0.0) ' Output blk BBox max points
        Dim blkRefEnt As Entity
        If ojbcoll IsNot Nothing Then

            For Each objId In ojbcoll

                blkRefEnt = acTrans.GetObject(objId, OpenMode.ForRead)

                If TypeOf (blkRefEnt) Is Polyline Then
                    Return True


                End If

            Next

        End If
        Return con
    End Function
    ''' <summary>
    ''' Makes a crossing-window selection between the two corners, filtered to lightweight polylines
    ''' that carry xdata registered under VESTHyDraw. When the prompt status is not OK the function
    ''' reaches its end without Return and yields Nothing, which IsPortPointConnected treats as not
    ''' connected.
    ''' </summary>
    Public Shared Function SelectAllHyDrawConnectionLines(ByVal acDocument As Document, pt2 As Point3d, pt4 As Point3d) As ObjectId()
        Dim acTypValAr(1) As TypedValue
        acTypValAr.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 0)
        acTypValAr.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDraw"), 1)
        Dim acSelFtr As SelectionFilter = New SelectionFilter(acTypValAr)
        Dim acSelRes As PromptSelectionResult
        acSelRes = acDocument.Editor.SelectCrossingWindow(pt2, pt4, acSelFtr)
        If acSelRes.Status = PromptStatus.OK Then
            Dim acSSet As SelectionSet = acSelRes.Value
            If Not acSSet Is Nothing Then
                Return acSSet.GetObjectIds()
            End If
        End If
    End Function
    ''' <summary>
    ''' Finds the nested PORT block whose drawing-space insertion point equals acPoint. It sets
    ''' IsInternalPort from PORT_TYPE (INT in any case means internal) and copies the FREE1 text
    ''' into PortApplicationType. Dynamic blocks are named by their dynamic definition so that
    ''' anonymous copies still match. If no port or attribute matches, the fields keep earlier
    ''' values; with several matching ports the last one enumerated wins.
    ''' </summary>
    Private Sub CheckPortType(acTrans As Transaction, ByVal blkRef As BlockReference, ByVal acPoint As Point3d)
        Dim Btr As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)
        Dim BtrEnm As BlockTableRecordEnumerator = Btr.GetEnumerator()
        Dim strBlockName As String = ""
        While BtrEnm.MoveNext()

            Dim Ent As DBObject = acTrans.GetObject(BtrEnm.Current, OpenMode.ForRead)
            If TypeOf (Ent) Is BlockReference Then
                Dim BRef As BlockReference = Ent
                If BRef.IsDynamicBlock Then
                    Dim DynTblRec As BlockTableRecord = acTrans.GetObject(BRef.DynamicBlockTableRecord, OpenMode.ForRead)
                    strBlockName = DynTblRec.Name
                Else
                    strBlockName = BRef.Name
                End If
                If strBlockName.ToUpperInvariant = "PORT" Then
                    ' Port positions are in the parent definition's space, so they are mapped
                    ' through the parent's BlockTransform. IsEqualTo uses the default tolerance,
                    ' so acPoint must be the computed port position, not a loose pick.
                    Dim blkPosition As Point3d = BRef.Position.TransformBy(blkRef.BlockTransform)
                    If blkPosition.IsEqualTo(acPoint) Then
                        Dim AttrCol As AttributeCollection = BRef.AttributeCollection
                        If AttrCol.Count > 0 Then
                            For nP As Integer = 0 To AttrCol.Count - 1
                                Dim Attrf As AttributeReference = acTrans.GetObject(AttrCol(nP), OpenMode.ForRead)
                                If Attrf.Tag = "PORT_TYPE" Then
                                    If Attrf.TextString.ToUpperInvariant = "INT" Then
                                        IsInternalPort = True
                                    Else
                                        IsInternalPort = False
                                    End If
                                End If
                                If Attrf.Tag = "FREE1" Then
                                    PortApplicationType = Attrf.TextString
                                End If
                            Next
                        End If

                    End If
                End If
            End If
            Ent.Dispose ' very important in order to provide a stop point
        End While
    End Sub
    ''' <summary>
    ''' Projects SelPoint onto the polyline, then treats each pair of consecutive vertices as a
    ''' straight segment, ignoring bulges. Returns the start of the first segment that contains the
    ''' projection and stores a copy in SelConLineSegment; the closing segment of a closed polyline
    ''' is not tried. On no hit or an exception it returns the polyline's StartPoint. Example:
    ''' vertices (0,0),(10,0),(10,10) and pick (12,4) project to (10,4), giving (10,0).
    ''' </summary>
    Private Function GetStartPointOfLineSgementNearPoint(ByVal acPLine As Polyline, ByVal SelPoint As Point3d) As Point3d
        Try
            SelPoint = acPLine.GetClosestPointTo(SelPoint, False)
            For i As Integer = 0 To acPLine.NumberOfVertices - 2
                Dim segment As New Line(acPLine.GetPoint3dAt(i), acPLine.GetPoint3dAt(i + 1))
                Dim pointOnSegment As Point3d = segment.GetClosestPointTo(SelPoint, False)
                If pointOnSegment.IsEqualTo(SelPoint) Then
                    ' A fresh Line is stored because segment is disposed before the return.
                    SelConLineSegment = New Line(segment.StartPoint, segment.EndPoint)
                    Dim startPoint As Point3d = segment.StartPoint
                    Dim Direction As Vector3d = segment.StartPoint.GetVectorTo(segment.EndPoint)
                    segment.Dispose()
                    Return startPoint
                End If
                segment.Dispose()
            Next
        Catch
        End Try
        Return acPLine.StartPoint
    End Function
    ''' <summary>
    ''' Uses the same segment search as GetStartPointOfLineSgementNearPoint, but keeps the hit
    ''' segment itself in SelPointLine and reduces its direction to one axis. Returns YVector only
    ''' when the segment is parallel to it. Diagonal segments, no match and exceptions all give
    ''' XVector.
    ''' </summary>
    Private Function GetDirectionForPoint(ByVal acPLine As Polyline, ByVal SelPoint As Point3d) As Vector3d
        Try
            SelPoint = acPLine.GetClosestPointTo(SelPoint, False)
            For i As Integer = 0 To acPLine.NumberOfVertices - 2
                Dim segment As New Line(acPLine.GetPoint3dAt(i), acPLine.GetPoint3dAt(i + 1))
                Dim pointOnSegment As Point3d = segment.GetClosestPointTo(SelPoint, False)
                If pointOnSegment.IsEqualTo(SelPoint) Then
                    ' The matched segment is not disposed because SelPointLine now holds it.
                    SelPointLine = segment
                    Dim startPoint As Point3d = segment.StartPoint
                    Dim Direction As Vector3d = startPoint.GetVectorTo(segment.EndPoint)
                    Direction = Direction.GetNormal
                    If Direction.IsParallelTo(YVector) Then
                        Return YVector
                    Else
                        Return XVector
                    End If
                End If
                segment.Dispose()
            Next
        Catch
        End Try
        Return XVector
    End Function
    ''' <summary>
    ''' Builds a filled round dot. Two vertices ConDotRadius apart with bulge 1 form two
    ''' half-circles of diameter ConDotRadius, and a width of ConDotRadius fills a disk of radius
    ''' ConDotRadius. Example: radius 2 at (5,5) gives vertices (4,5) and (6,5); the centreline
    ''' radius of 1 is widened to cover 0 through 2.
    ''' </summary>
    Private Function getPloyLine(ByVal acPoint As Point3d, ByVal ConDotRadius As Double, ByVal colorIndex As Integer) As Polyline

        Dim points As Point2dCollection = New Point2dCollection()
        ' then add the points you want for your polyline
        points.Add(New Point2d(acPoint.X - ConDotRadius / 2, acPoint.Y)) ' for point1
        points.Add(New Point2d(acPoint.X + ConDotRadius / 2, acPoint.Y)) ' for point2
        Dim PolyLine As New Polyline()
        ' declare and define your polyline object then add some vertexes to it
        ' by using the vertexes you added to the collection previously
        ' remember to specify the bulge, starting width, and ending width
        PolyLine.AddVertexAt(0, points(0), 1, ConDotRadius, ConDotRadius)
        PolyLine.AddVertexAt(1, points(1), 1, ConDotRadius, ConDotRadius)
        PolyLine.Closed = True
        PolyLine.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.None, CShort(colorIndex))
        Return PolyLine    ' and return it
    End Function
    ''' <summary>
    ''' Returns False when any polyline inside the parent's definition starts or ends within 0.1
    ''' drawing units of PortPoint after mapping through BlockTransform, otherwise True. Only
    ''' polylines inside the block definition are checked, not connections in the drawing, and the
    ''' 0.1 tolerance is fixed rather than scaled by Consta.
    ''' </summary>
    Private Function IsPortPointFree(ByVal acTrans As Transaction, ByVal PortPoint As Point3d, ByVal ParentBlk As BlockReference) As Boolean


        Dim Btr As BlockTableRecord = acTrans.GetObject(ParentBlk.BlockTableRecord, OpenMode.ForRead)
        Dim BtrEnm As BlockTableRecordEnumerator = Btr.GetEnumerator()
        While BtrEnm.MoveNext()
            Dim Ent As DBObject = acTrans.GetObject(BtrEnm.Current, OpenMode.ForRead)
            If TypeOf (Ent) Is Polyline Then
                Dim ConnLine As Polyline = Ent
                Dim acPoint1 As Point3d = ConnLine.StartPoint.TransformBy(ParentBlk.BlockTransform)
                Dim acPoint2 As Point3d = ConnLine.EndPoint.TransformBy(ParentBlk.BlockTransform)

                If (acPoint1.DistanceTo(PortPoint) < 0.1) Then
                    Return False

                ElseIf (acPoint2.DistanceTo(PortPoint) < 0.1) Then
                    Return False

                End If
            End If

            Ent.Dispose() ' very important in order to provide a stop point
        End While
        Return True
    End Function
    ''' <summary>
    ''' Read-only counterpart of CheckPortType that returns at the first PORT_TYPE attribute on the
    ''' matching PORT block, True for INT in any case. When no port or attribute matches, execution
    ''' reaches End Function and Visual Basic returns the Boolean default, False.
    ''' </summary>
    Private Function IsIntPort(ByVal acTrans As Transaction, ByVal blkRef As BlockReference, ByVal acPoint As Point3d) As Boolean

        Dim Btr As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)
        Dim BtrEnm As BlockTableRecordEnumerator = Btr.GetEnumerator()
        Dim strBlockName As String = ""
        While BtrEnm.MoveNext()

            Dim Ent As DBObject = acTrans.GetObject(BtrEnm.Current, OpenMode.ForRead)
            If TypeOf (Ent) Is BlockReference Then
                Dim BRef As BlockReference = Ent
                If BRef.IsDynamicBlock Then
                    Dim DynTblRec As BlockTableRecord = acTrans.GetObject(BRef.DynamicBlockTableRecord, OpenMode.ForRead)
                    strBlockName = DynTblRec.Name
                Else
                    strBlockName = BRef.Name
                End If
                If strBlockName.ToUpperInvariant = "PORT" Then
                    Dim blkPosition As Point3d = BRef.Position.TransformBy(blkRef.BlockTransform)
                    If blkPosition.IsEqualTo(acPoint) Then
                        Dim AttrCol As AttributeCollection = BRef.AttributeCollection
                        If AttrCol.Count > 0 Then
                            For nP As Integer = 0 To AttrCol.Count - 1
                                Dim Attrf As AttributeReference = acTrans.GetObject(AttrCol(nP), OpenMode.ForRead)
                                If Attrf.Tag = "PORT_TYPE" Then
                                    If Attrf.TextString.ToUpperInvariant = "INT" Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                End If

                            Next
                        End If

                    End If
                End If
            End If
            Ent.Dispose ' very important in order to provide a stop point
        End While
    End Function
    Public Sub New()
        oResManager = New VestLocalization.ResManager

        initializeVars()

    End Sub
    ''' <summary>
    ''' Draws a snap marker of fixed screen size: a light blue circle of 7 pixels, a 7-pixel dot in
    ''' the status colour, then a 5-pixel pale dot drawn after it. This leaves a 2-pixel coloured
    ''' ring, colour index 250 when connected and green when free.
    ''' </summary>
    Private Sub DrawSnapPoint(ByVal point3d As Point3d, ByVal e As PointMonitorEventArgs, ByVal isconnected As Boolean)
        Dim Coloor As Autodesk.AutoCAD.Colors.Color = Nothing


        If isconnected = True Then
            Coloor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByColor, 250)
        ElseIf isconnected = False Then
            Coloor = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 255, 0)
        End If

        ' Pixels per drawing unit along X at this point; dividing a pixel count by it gives
        ' drawing units, so the marker keeps its size at any zoom. Example: 20 pixels per unit
        ' makes 7/20 = 0.35 units.
        Dim NoPixels As Double = e.Context.DrawContext.Viewport.GetNumPixelsInUnitSquare(point3d).X
        Dim drawCircle As New Circle(point3d, New Vector3d(0.0, 0.0, 1.0), 7 / NoPixels)

        drawCircle.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(173, 221, 247)
        DrawTransient(e, drawCircle)
        DrawTransient(e, getPloyLine1(point3d, 7 / NoPixels, 1, Coloor))
        DrawTransient(e, getPloyLine1(point3d, 7 / NoPixels, 1, Coloor))
        DrawTransient(e, getPloyLine1(point3d, 7 / NoPixels, 1, Coloor))
        DrawTransient(e, getPloyLine1(point3d, 5 / NoPixels, 0, Coloor))
        DrawTransient(e, getPloyLine1(point3d, 5 / NoPixels, 0, Coloor))
        DrawTransient(e, getPloyLine1(point3d, 5 / NoPixels, 0, Coloor))


    End Sub
    ''' <summary>
    ''' Draws the entity into the current monitor frame and disposes it at once, so each call needs
    ''' a newly built entity that is not used afterwards.
    ''' </summary>
    Private Sub DrawTransient(ByVal e As PointMonitorEventArgs, ByVal ent As Entity)
        e.Context.DrawContext.Geometry.Draw(ent)
        ent.Dispose()
    End Sub
    ''' <summary>
    ''' Uses the same filled-dot construction as getPloyLine. IsOuter = 1 applies col, and any other
    ''' value uses a fixed pale fill for the inner dot of a snap marker.
    ''' </summary>
    Private Function getPloyLine1(ByVal acPoint As Point3d, ByVal ConDotRadius As Double, ByVal IsOuter As Integer, col As Autodesk.AutoCAD.Colors.Color) As Polyline


        Dim points As Point2dCollection = New Point2dCollection()
        ' then add the points you want for your polyline
        points.Add(New Point2d(acPoint.X - ConDotRadius / 2, acPoint.Y)) ' for point1
        points.Add(New Point2d(acPoint.X + ConDotRadius / 2, acPoint.Y)) ' for point2
        Dim PolyLine As New Polyline()
        ' declare and define your polyline object then add some vertexes to it
        ' by using the vertexes you added to the collection previously
        ' remember to specify the bulge, starting width, and ending width
        PolyLine.AddVertexAt(0, points(0), 1, ConDotRadius, ConDotRadius)
        PolyLine.AddVertexAt(1, points(1), 1, ConDotRadius, ConDotRadius)
        PolyLine.Closed = True
        If IsOuter = 1 Then
            PolyLine.Color = col
        Else
            PolyLine.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(212, 245, 247)
        End If
        Return PolyLine    ' and return it
    End Function
    ''' <summary>
    ''' True when the group name contains Insert (case-sensitive), which already covers
    ''' SlipinCartridgeInsert. Or evaluates both operands, so Contains always runs and
    ''' ComponentTypeGroup must not be Nothing.
    ''' </summary>
    Private Function IsSlipInInsertSymbol(ComponentTypeGroup As String) As Boolean
        Dim IsSlipIn As Boolean = False
        If ComponentTypeGroup = "SlipinCartridgeInsert" Or ComponentTypeGroup.Contains("Insert") Then
            IsSlipIn = True
            Return IsSlipIn
        End If
        Return IsSlipIn
    End Function
    ''' <summary>
    ''' Styles a polyline as a connector of the named type, then attaches xdata and connection
    ''' properties. The first ConnectionTypes entry whose ConnectionTypeName equals ConnType exactly
    ''' supplies the layer (created if missing), linetype, colour, lineweight and linetype scale.
    ''' With no match the polyline keeps its styling, InternalName stays empty, and
    ''' ActualConnectionType, ConLineColor and ConLineWeight keep earlier values, yet xdata and
    ''' properties are still added.
    ''' </summary>
    Public Sub ChangePolylineToConnector(ByVal acDocument As Document, ByVal acTrans As Transaction, ByVal ConPline As Polyline, ByVal ConnType As String, ByVal App As String)
        RemoveColinearLines(ConPline)
        ' The configuration is created once on first use and reused by later calls.
        If (ObjConnectionConfig Is Nothing) Then
            ObjConnectionConfig = New ConnectionConfig()
        End If
        Dim InternalName As String = String.Empty
        With ObjConnectionConfig.ConnectionLines
            'get layer  and linePattern from connection type.
            For i As Integer = 0 To .ConnectionTypes.Length - 1
                If (ConnType = .ConnectionTypes(i).ConnectionTypeName) Then
                    InternalName = .ConnectionTypes(i).InternalName
                    PublicFunctions.CheckLayerExist(acDocument, .ConnectionTypes(i).Layer, .ConnectionTypes(i).LineColor, .ConnectionTypes(i).LineWeight)
                    ConPline.LayerId = PublicFunctions.GetLayerID(acDocument, acTrans, .ConnectionTypes(i).Layer)
                    ConPline.Linetype = .ConnectionTypes(i).LinePattern
                    ActualConnectionType = .ConnectionTypes(i).ConnectionType
                    ' BYLAYER here gives a ByLayer colour, so the line follows its layer. Any
                    ' other value must parse as a Short colour index, or CShort throws.
                    If .ConnectionTypes(i).ConnectionLineColor.ToUpperInvariant = "BYLAYER" Then
                        ConLineColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256)
                    Else
                        ConLineColor = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.None, CShort(.ConnectionTypes(i).LineColor))
                    End If
                    ' Lineweight BYLAYER is matched in any case; other values pass through
                    ' RemoveUnit and then SelectLineWeight.
                    If .ConnectionTypes(i).LineWeight.ToUpperInvariant = "BYLAYER" Then
                        ConLineWeight = LineWeight.ByLayer
                    Else
                        ConLineWeight = SelectLineWeight(RemoveUnit(.ConnectionTypes(i).LineWeight))
                    End If
                    Dim scale As Double
                    ' Parsing uses the invariant culture, so 2.5 reads as 2.5 under any system
                    ' locale. An empty or unparsable value falls back to scale 1.
                    If Double.TryParse(.ConnectionTypes(i).LineTypeScale, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, scale) = False Then scale = 1
                    ConPline.LinetypeScale = scale

                    Exit For
                End If
            Next
        End With
        AddXdataToConnection(acDocument, acTrans, ConPline)
        Dim ConnProp As ConnectionProperties = New ConnectionProperties(acDocument)
        ' Settings are read from the document only on the first call and then cached in
        ' ObjSettingsutility.
        If ObjSettingsutility Is Nothing Then
            ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        End If
        ConnProp.AddConnectionProperties(acTrans, ConPline, App, ConnType, InternalName, ObjSettingsutility, ActualConnectionType)

    End Sub
#End Region

End Class
