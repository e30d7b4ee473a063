' Draws live cursor feedback while a connection is being routed. On each pointer move the handler
' looks at the entities under the cursor, picks the nearest symbol port or connection polyline,
' and paints the jig polyline plus a green or red marker at the chosen point. A symbol hit also
' draws snap points for the symbol's free ports, its stacked-symbol ports, and a computed
' secondary B port for insert-type symbols. Results are kept in class fields that persist between
' calls, such as SelPoint, SelectedObjectID, ConSelectedObjID, SecBportPosition and SecBPortObjID.
' DrawSnappointForBPortAndStackedSymbol must run before the port-distance loop, because the
' ConnectionToSecBPort flag it sets decides whether SecBportPosition becomes a candidate point.
Option Strict Off
Option Explicit On
Imports System.Math


Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors

Imports HyDrawCAD_InsertSymbol
Imports ObdeVex.PublicFunctions
Imports System.Collections.Generic


Partial Public Class CreateConnection


    ''' <summary>
    ''' Point-monitor handler. The three selection flags are cleared on every call, so a symbol or
    ''' connection counts as selected only while this call finds it under the cursor again.
    ''' </summary>
    Private Sub ConPointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs)
        ' Returning here happens before the flags are reset, so the previous call's selection
        ' state survives when there is nothing to draw into.
        If e.Context.DrawContext Is Nothing Then
            Return
        End If

        isSymbolSelected = False
        isConSelected = False
        IsInternalPort = False

        Dim ConChamferPointSelected As Boolean = False
        Dim ConSelected As Polyline = Nothing
        Dim SymSubSystemName As String = String.Empty

        ' With no picked entities, only the jig is repainted (the final Else branch).
        Dim FullSubEntPathArr As FullSubentityPath() = e.Context.GetPickedEntities()

        If Not FullSubEntPathArr.Length = 0 Then
            Dim isItemSelected As Boolean = False

            Dim PromptStatus As String = ""
            Dim isSymbolchecked As Boolean = False
            Dim ConLineSelected As Boolean = False

            Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Try
                ' Entities are only read; the transaction is committed or aborted after the scan.
                acTrans = acDocument.Database.TransactionManager.StartOpenCloseTransaction()

                For Each oSubEntpath As FullSubentityPath In FullSubEntPathArr
                    Dim objIdArr() As ObjectId = oSubEntpath.GetObjectIds()

                    For Each id As ObjectId In objIdArr
                        If Not id.IsErased Then
                            Dim CurrEnt As Entity = TryCast(acTrans.GetObject(id, OpenMode.ForRead), Entity)

                            If TypeOf CurrEnt Is BlockReference Then
                                If Not CurrEnt.IsErased Then
                                    Dim CurBRef As BlockReference = TryCast(CurrEnt, BlockReference)

                                    ' The subsystem's name is remembered so that a connection
                                    ' polyline whose owning block has this name is skipped below.
                                    ' This works only when the block reference comes before the
                                    ' polyline in pick order.
                                    If oSymProp.IsValidSubSystem(CurBRef) Then
                                        SymSubSystemName = CurBRef.Name
                                    End If

                                    If Not oSymProp.IsValidSubSystem(CurBRef) Then
                                        Dim oCurrentBlkRef As BlockReference = TryCast(acTrans.GetObject(CurBRef.ObjectId, OpenMode.ForRead), BlockReference)
                                        ' curBTR is the space or block definition that contains
                                        ' this reference. If nothing inserts it, the reference
                                        ' sits directly in a layout and gets snap points.
                                        ' Otherwise it gets them only when the first insert of
                                        ' that container is not a subsystem, so symbols nested
                                        ' inside a subsystem show no port markers.
                                        Dim curBTR As BlockTableRecord = TryCast(acTrans.GetObject(oCurrentBlkRef.OwnerId, OpenMode.ForRead), BlockTableRecord)

                                        Dim blkIdCollection As ObjectIdCollection = curBTR.GetBlockReferenceIds(True, False)
                                        ' Cleared before the helper call, which sets it to True
                                        ' when the cursor is within range of this block's
                                        ' secondary B port.
                                        ConnectionToSecBPort = False
                                        If blkIdCollection.Count = 0 Then
                                            DrawSnappointForBPortAndStackedSymbol(oSymProp, CurBRef, acTrans, e)
                                        Else
                                            Dim oFirstCurBlkRef As BlockReference = TryCast(acTrans.GetObject(blkIdCollection(0), OpenMode.ForRead), BlockReference)

                                            If TypeOf oFirstCurBlkRef Is BlockReference Then
                                                If Not oSymProp.IsValidSubSystem(oFirstCurBlkRef) Then
                                                    DrawSnappointForBPortAndStackedSymbol(oSymProp, CurBRef, acTrans, e)
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Start value for the nearest-port search; any port that
                                    ' passes the range test below replaces it.
                                    Dim DistanceFromSelpt As Double = 1000.0
                                    Dim pts As Point3dCollection = PublicFunctions.getSymbolPortPoints(acTrans, CurBRef, oSymProp)

                                    If Not pts Is Nothing Then
                                        If ConnectionToSecBPort = True Then
                                            pts.Add(SecBportPosition)
                                        End If

                                        For Each p As Point3d In pts
                                            Dim pt1 As Point3d = p
                                            Dim pt2 As Point3d = e.Context.RawPoint
                                            Dim Distance As Double = pt2.DistanceTo(pt1)
                                            Dim Extent As Double = Math.Abs(CurBRef.ScaleFactors.X)
                                            ' A port qualifies within twice the absolute X scale
                                            ' of the block; with scale 1.5 that is 3 units. Strict
                                            ' < means that of two equally distant ports, the first
                                            ' one is kept.
                                            If Distance <= 2 * Extent And Distance < DistanceFromSelpt Then
                                                DistanceFromSelpt = Distance
                                                isItemSelected = True
                                                isSymbolchecked = True
                                                ' Symbol state is recorded even if the subsystem
                                                ' check below then rejects the port.
                                                SelSymbolxtents = CurBRef.GeometryExtentsBestFit()
                                                isSymbolSelected = True

                                                SelectedObjectID = CurBRef.ObjectId
                                                SelPoint = p

                                                ' For subsystems, an occupied port clears
                                                ' isItemSelected only. The search then keeps going
                                                ' and no marker is drawn, while isSymbolSelected and
                                                ' SelPoint keep the occupied port.
                                                If oSymProp.IsValidSubSystem(CurBRef) Then
                                                    If Not IsPortPointFree(acTrans, p, CurBRef) Then
                                                        isItemSelected = False
                                                    End If
                                                End If
                                            End If
                                        Next

                                    End If
                                End If
                            ElseIf TypeOf CurrEnt Is Polyline Then
                                If PublicFunctions.IsValidConnection(CurrEnt) Then
                                    Dim EntBlkTblRec As BlockTableRecord = TryCast(acTrans.GetObject(CurrEnt.OwnerId, OpenMode.ForRead), BlockTableRecord)

                                    ' Exit For leaves only the inner ObjectId loop. The outer path
                                    ' loop carries on, because isItemSelected has not been set
                                    ' yet.
                                    If SymSubSystemName = EntBlkTblRec.Name Then
                                        Exit For
                                    End If

                                    ConSelectedObjID = CurrEnt.ObjectId
                                    Dim cEnt As Polyline = TryCast(CurrEnt, Polyline)
                                    ConSelected = TryCast(CurrEnt, Polyline)
                                    isItemSelected = True
                                    ConLineSelected = True

                                    ' ComputedPoint is used here rather than RawPoint, so object
                                    ' snaps affect where on the connection the point lands.
                                    SelPoint = cEnt.GetClosestPointTo(e.Context.ComputedPoint, False)
                                    selConLineDir = GetDirectionForPoint(cEnt, SelPoint)
                                    ' Landing exactly on either end flags a chamfer point. That
                                    ' keeps the search loops running so a symbol port at the same
                                    ' spot can still take over, and it turns the marker red when
                                    ' no first point exists yet.
                                    If cEnt.EndPoint.IsEqualTo(SelPoint) Or cEnt.StartPoint.IsEqualTo(SelPoint) Then
                                        ConChamferPointSelected = True
                                    End If

                                    'Checking if the Startpoint of LineSegment in Connection is Near the end of cursor
                                    isConSelected = True
                                    SelConLineSegmentStartPoint = GetStartPointOfLineSgementNearPoint(cEnt, SelPoint)
                                End If
                            End If

                            ' Releases the object opened for read once its data has been taken.
                            CurrEnt.Dispose()
                        End If

                        ' The scan stops at the first definite hit. A hit on a connection's end
                        ' point does not stop it.
                        If (isItemSelected And Not ConChamferPointSelected) Then
                            Exit For
                        End If
                    Next
                    If (isItemSelected And Not ConChamferPointSelected) Then
                        Exit For
                    End If
                Next

                acTrans.Commit()
            Catch ex As Exception
                ' Flags and fields set before the failure stay as they are and still drive the
                ' drawing below.
                acTrans.Abort()
            Finally
                acTrans.Dispose()
            End Try

            If isItemSelected Then
                If Not ConnectionJig Is Nothing Then
                    ' The jig is drawn before the marker so the marker appears over it.
                    Dim PltTempo As Polyline = ConnectionJig.GetPolylineToDraw()

                    e.Context.DrawContext.Geometry.Draw(PltTempo)

                    PltTempo.Dispose()
                End If

                'For displaying a circle in green or red color at the selected point
                Dim PixelWidthTempo As Double = e.Context.DrawContext.Viewport.GetNumPixelsInUnitSquare(SelPoint).X
                ' Dividing by pixels per unit gives a radius of about 8 screen pixels at any zoom;
                ' at 4 pixels per unit the radius is 2 drawing units.
                Dim SnapPointTempo As New Circle(SelPoint, Vector3d.ZAxis, 8.0 / PixelWidthTempo)

                ' A FirstPoint at the origin is treated as "no first point picked yet".
                If FirstPoint.IsEqualTo(Point3d.Origin) Then

                    ' This test comes before the chamfer test, so a connection hit without any
                    ' symbol port hit is green even at an end point. Each DrawMarkerEntity call
                    ' draws a newly built marker in color index 3 (green) or 1 (red).
                    If ConLineSelected And Not isSymbolchecked Then
                        SnapPointTempo.Color = Color.FromColorIndex(ColorMethod.None, 3) 'green
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                    ElseIf ConChamferPointSelected And isItemSelected Then
                        SnapPointTempo.Color = Color.FromColorIndex(ColorMethod.None, 1) 'red
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 1))
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 1))
                    ElseIf Not ConChamferPointSelected And isItemSelected Then
                        SnapPointTempo.Color = Color.FromColorIndex(ColorMethod.None, 3) 'green
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                    End If
                Else
                    'If residual LineSegment exists(that is not part of a pipe/Wire) then check whether selection of Port is IsInternalPort or not
                    If (SelPoint.IsEqualTo(FirstPoint) = True) Then 'old first point is selected again
                        SnapPointTempo.Color = Color.FromColorIndex(ColorMethod.None, 1) 'red
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 1))
                    ElseIf FirstPointIsInternalPort = IsInternalPort Then 'e.g: A=A or A=B or B=B
                        SnapPointTempo.Color = Color.FromColorIndex(ColorMethod.None, 3) 'green
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 3))
                    Else
                        SnapPointTempo.Color = Color.FromColorIndex(ColorMethod.None, 1) 'red
                        DrawMarkerEntity(e, getPloyLine(SelPoint, 8.0 / PixelWidthTempo, 1))
                    End If
                End If

                ' The circle is transient: it is drawn into this frame only and then disposed.
                e.Context.DrawContext.Geometry.Draw(SnapPointTempo)
                SnapPointTempo.Dispose()

            Else 'If symbol is not selected then it can be a connection is selected(jig/endpoint/midpoint snap) hence checking 
                'Called evertime as many things are done to repaint the jig properly on top of other entities.
                If Not ConnectionJig Is Nothing Then
                    Dim PltTempo As Polyline = ConnectionJig.GetPolylineToDraw()

                    e.Context.DrawContext.Geometry.Draw(PltTempo)

                    PltTempo.Dispose()
                End If
            End If
        Else
            ' No entity under the cursor: only the jig is repainted, so it stays visible while the
            ' cursor moves over empty space.
            If Not ConnectionJig Is Nothing Then
                Dim PltTempo As Polyline = ConnectionJig.GetPolylineToDraw()

                e.Context.DrawContext.Geometry.Draw(PltTempo)

                PltTempo.Dispose()
            End If
        End If
    End Sub 'ConPointMonitor

    ''' <summary>
    ''' Takes ownership of the entity and disposes it after drawing, so callers must pass a freshly
    ''' built entity and not use it afterwards.
    ''' </summary>
    Private Sub DrawMarkerEntity(ByVal e As PointMonitorEventArgs, ByVal ent As Entity)
        e.Context.DrawContext.Geometry.Draw(ent)
        ent.Dispose()
    End Sub

    ''' <summary>
    ''' Draws snap points for a block that is not nested in a subsystem. Non-insert stacked symbols
    ''' go through the stacked routine; all other symbols get their free ports drawn plus a
    ''' secondary-B-port search. If the cursor is near this block's stored secondary B port, the
    ''' method marks the symbol as selected at that point.
    ''' </summary>
    Private Sub DrawSnappointForBPortAndStackedSymbol(ByVal oSym As SymbolProperty, ByVal blk As BlockReference,
                                           ByVal acTrans As Transaction, ByVal e As PointMonitorEventArgs)

        Dim ObjeCol As ObjectIdCollection = New ObjectIdCollection()

        Dim NoOfsymPPortConnected As Integer
        NoOfsymPPortConnected = 0
        Dim componentType As String = oSym.GetComponentTypeGroup(blk)

        Dim IsInsertType As Boolean = False

        ' The "Insert" test already covers "SlipinCartridgeInsert"; covers are matched separately.
        If componentType = "SlipinCartridgeInsert" Or componentType.Contains("Insert") Or componentType.Contains("SlipinCartridgeCover") Then
            IsInsertType = True
        End If

        If IsInsertType = False Then
            ' Symbols that IsStackedSymbols reports as stacked get their markers from
            ' DrawSnapPointsForStacked, which receives the collection and count passed alongside.
            If IsStackedSymbols(blk.ObjectId, ObjeCol, NoOfsymPPortConnected) Then
                DrawSnapPointsForStacked(NoOfsymPPortConnected, acTrans, e, ObjeCol, oSym)
            End If
        End If

        ' VB's Or evaluates both sides, so IsStackedSymbols runs here for insert types too, and a
        ' second time for other types.
        If IsInsertType = True Or IsStackedSymbols(blk.ObjectId, ObjeCol, NoOfsymPPortConnected) = False Then
            Dim pts As Point3dCollection = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, blk)
            For Each p As Point3d In pts
                Dim pt1 As Point3d = p

                Dim IsConnected As Boolean = False
                For Each c As Polyline In ConnList
                    ' A port counts as connected when any polyline in ConnList starts or ends
                    ' within 0.1 units of it. Only unconnected ports get a snap point.
                    If DistanceFromPoint(c.StartPoint, pt1) < 0.1 Or DistanceFromPoint(c.EndPoint, pt1) < 0.1 Then
                        IsConnected = True
                    End If
                Next

                If IsConnected = False Then
                    DrawSnapPoint(pt1, e, IsConnected)
                End If
            Next

            'Finds SecB port and draws pt        
            FindAndDrawSnapPointForSecBPort(oSym, blk, pts, acTrans, e)
        End If

        Dim Consta As Double
        ' The local Consta hides the field. When the field is 25.4, the local becomes
        ' Round(1/25.4, 6) = 0.03937; otherwise it is 1.
        If Me.Consta = 25.4 Then
            Consta = Math.Round(1 / 25.4, 6)
        Else
            Consta = 1
        End If

        'For snapping to Secondary B Port of the SymbolPortPoint
        Dim DistanceFromSelpt1 As Double = 1000.0

        'Finding the Distance of curr point from the JointPortOrigin point
        Dim pt2 As Point3d = e.Context.RawPoint
        ' SecBportPosition keeps the value from the most recent insert processed, so it is used
        ' only when SecBPortObjID names this block.
        Dim Distance1 As Double = pt2.DistanceTo(SecBportPosition)
        Dim Extent1 As Double = Math.Abs(blk.ScaleFactors.X)
        ' The first test means Distance1 <= 2 * Consta: within 2 units when Consta is 1, or within
        ' about 0.0787 when it is 0.03937. Setting ConnectionToSecBPort makes the caller add
        ' SecBportPosition to the candidate ports.
        If 2 * Consta - Distance1 >= 0 And Distance1 <= DistanceFromSelpt1 And SecBPortObjID = blk.ObjectId Then
            isSymbolSelected = True
            ConnectionToSecBPort = True
            SelPoint = SecBportPosition
            SelSymbolxtents = blk.GeometryExtentsBestFit()
        End If
    End Sub

    ''' <summary>
    ''' Draws a snap point at PortPoint only when no end of a connection in ConnList lies within 0.1
    ''' units of it.
    ''' </summary>
    Private Sub DrawSnapPointIfNotConnected(ByVal PortPoint As Point3d, ByVal e As PointMonitorEventArgs)
        Dim IsConnected As Boolean = False
        For Each c As Polyline In ConnList
            If DistanceFromPoint(c.StartPoint, PortPoint) < 0.1 Or DistanceFromPoint(c.EndPoint, PortPoint) < 0.1 Then
                IsConnected = True
            End If
        Next

        If IsConnected = False Then
            DrawSnapPoint(PortPoint, e, IsConnected)
        End If
    End Sub

    ''' <summary>
    ''' Draws free port points that lie near the edge of the min–max box and skips those well inside
    ''' it.
    ''' </summary>
    Private Sub DrawSnapPointsForStackedSymbols(ByVal symbolPortPoints As Point3dCollection, ByVal min As Point3d, ByVal max As Point3d, ByVal e As PointMonitorEventArgs)
        For Each p As Point3d In symbolPortPoints
            Dim pt2 As Point3d = p
            Dim skipPoint As Boolean = False
            ' A point is skipped only when it is more than 0.3 / Consta from both X bounds and
            ' also from both Y bounds. For example, with Consta 1 and a box from (0,0) to (10,5),
            ' the point (5,2.5) is skipped while (0.2,2.5) is kept.
            If Math.Abs(pt2.X - min.X) > (0.3 / Consta) And Math.Abs(pt2.X - max.X) > (0.3 / Consta) Then
                If Math.Abs(pt2.Y - min.Y) > (0.3 / Consta) And Math.Abs(pt2.Y - max.Y) > (0.3 / Consta) Then
                    skipPoint = True
                End If
            End If
            If skipPoint = False Then
                Dim IsConnected As Boolean = False
                For Each c As Polyline In ConnList
                    If DistanceFromPoint(c.StartPoint, pt2) < 0.1 Or DistanceFromPoint(c.EndPoint, pt2) < 0.1 Then
                        IsConnected = True
                    End If
                Next

                If IsConnected = False Then
                    DrawSnapPoint(pt2, e, IsConnected)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' For insert-type blocks, finds port A and port B in the block definition. When there is
    ''' exactly one B port, it works out the secondary B port on the far side of B, stores it in
    ''' SecBportPosition with its side in SecBportPositionStr, and draws a snap point there.
    ''' </summary>
    Private Sub FindAndDrawSnapPointForSecBPort(ByVal oSym As SymbolProperty, ByVal blk As BlockReference,
                                                ByVal symbolPortPoints As Point3dCollection,
                                                ByVal acTrans As Transaction, ByVal e As PointMonitorEventArgs)

        Dim componentType As String = oSym.GetComponentTypeGroup(blk)

        ' Cover types pass this test only if their group name also contains "Insert".
        If componentType = "SlipinCartridgeInsert" Or componentType.Contains("Insert") Then
            Dim BTR As BlockTableRecord = TryCast(acTrans.GetObject(blk.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)

            Dim APortPosition As Point3d = New Point3d
            Dim BPortPosition As Point3d = New Point3d
            Dim BlkExtents As Extents3d = New Extents3d
            Dim Min As Point3d = New Point3d
            Dim Max As Point3d = New Point3d
            Dim SecBPortPos As Point3d = New Point3d
            Dim NoOfPorts As Integer = 0
            'Loops through all the entities in the block to find the B port and the PortPoint of port A
            For Each id As ObjectId In BTR
                Dim dbObj As DBObject = acTrans.GetObject(id, OpenMode.ForRead)
                If TypeOf dbObj Is BlockReference Then
                    Dim bRef As BlockReference = TryCast(dbObj, BlockReference)
                    Dim attrCol As AttributeCollection = bRef.AttributeCollection

                    For i As Integer = 0 To attrCol.Count - 1
                        Dim attRef As AttributeReference = TryCast(acTrans.GetObject(attrCol(i), OpenMode.ForRead), AttributeReference)
                        ' The tag is compared in upper case, so "port_name" also matches.
                        If attRef.Tag.ToUpperInvariant() = "PORT_NAME" Then
                            Dim PortName As String = String.Empty
                            Dim OtherName As String = String.Empty

                            ' GetPortNameOfShape fills PortName and OtherName; its return value is
                            ' kept as FirstPortDisplay for the B port.
                            Dim Display As Double = GetPortNameOfShape(acTrans, attRef, PortName, OtherName)

                            'Store the portpoint of A & B Ports in variables
                            If PortName.Equals("A") Then
                                ' BlockTransform converts the nested reference's position into the
                                ' insert's own coordinate space, where the extents are also
                                ' measured.
                                APortPosition = bRef.Position.TransformBy(blk.BlockTransform)
                            End If

                            If PortName.Equals("B") Then
                                BPortPosition = bRef.Position.TransformBy(blk.BlockTransform)
                                BlkExtents = blk.GeometryExtentsBestFit()
                                Min = BlkExtents.MinPoint 'Bottom left
                                Max = BlkExtents.MaxPoint 'Top right
                                SecBPortPos = New Point3d(Min.X, Max.Y, 0)
                                'For returning the ObjectId of SecONDARY
                                If FBPort <> bRef.ObjectId Then
                                    ' The FirstPort fields change only when a different B-port
                                    ' reference is found, so they follow the last new B port seen.
                                    FBPort = bRef.ObjectId
                                    FirstPortName = PortName
                                    FirstPortOtherName = OtherName
                                    FirstPortDisplay = Display
                                End If
                                ' Only B ports are counted; A ports are just located.
                                NoOfPorts = NoOfPorts + 1
                            End If
                        End If
                    Next
                End If

                dbObj.Dispose()
            Next

            BlkExtents = blk.GeometryExtentsBestFit()

            ' Zero or several B ports leave SecBportPosition and SecBPortObjID untouched.
            If NoOfPorts = 1 Then
                ' Port A lying within 0.3 × |X scale| of the top or bottom edge of the extents
                ' selects the left/right layout.
                If Math.Abs(BlkExtents.MinPoint.Y - APortPosition.Y) < 0.3 * Math.Abs(blk.ScaleFactors.X) Or
                Math.Abs(BlkExtents.MaxPoint.Y - APortPosition.Y) < 0.3 * Math.Abs(blk.ScaleFactors.X) Then
                    'The symbol is oriented vertically or 0 degree
                    ExtensionLength = FindLengthOfExtension(acTrans, blk, BPortPosition, "LEFTRIGHT")

                    ' Example with scale 1: A.X = 0, B.X = 10 and an extension of 4 give 10 − 4 =
                    ' 6.
                    Dim LengthOfExtensionArc As Double = System.Math.Abs(BPortPosition.X - APortPosition.X) - (ExtensionLength * Math.Abs(blk.ScaleFactors.X))

                    ' A result near zero (under 0.1 / Consta) triggers a second measurement by
                    ' intersection. That value is multiplied by Consta before the difference is
                    ' recomputed.
                    If System.Math.Abs(LengthOfExtensionArc) < 0.1 / Consta Then
                        ExtensionLength = FindLengthOfExtensionByIntersection(acTrans, blk, BPortPosition, "LEFTRIGHT")
                        ExtensionLength = ExtensionLength * Consta
                        LengthOfExtensionArc = System.Math.Abs(BPortPosition.X - APortPosition.X) - (ExtensionLength * Math.Abs(blk.ScaleFactors.X))
                    End If

                    ' Continuing the example: 2 × 6 + 4 = 16.
                    Dim LengthOfArc As Double = (2 * LengthOfExtensionArc) + (ExtensionLength * Math.Abs(blk.ScaleFactors.X))

                    ' A lies left of B, so the secondary port is placed at B.X − 16 = −6 with B's
                    ' Y.
                    If APortPosition.X < BPortPosition.X Then
                        'The SecBPort is to the left
                        SecBportPositionStr = "LEFT"
                        Dim UpdatedPointPos As Point3d = New Point3d(BPortPosition.X - LengthOfArc, BPortPosition.Y, 0)
                        If SecBportPosition <> UpdatedPointPos Then
                            SecBportPosition = UpdatedPointPos
                        End If
                        DrawSnapPoint(SecBportPosition, e, False)
                    Else
                        'The SecBPort is to the right
                        SecBportPositionStr = "RIGHT"
                        Dim UpdatedPointPos As Point3d = New Point3d(BPortPosition.X + LengthOfArc, BPortPosition.Y, 0)
                        If SecBportPosition <> UpdatedPointPos Then
                            SecBportPosition = UpdatedPointPos
                        End If
                        DrawSnapPoint(SecBportPosition, e, False)
                    End If
                ElseIf Math.Abs(BlkExtents.MinPoint.X - APortPosition.X) < 0.3 * Math.Abs(blk.ScaleFactors.X) Or
                Math.Abs(BlkExtents.MaxPoint.X - APortPosition.X) < 0.3 * Math.Abs(blk.ScaleFactors.X) Then
                    'The symbol is oriented horizontally or 90 degree
                    ExtensionLength = FindLengthOfExtension(acTrans, blk, BPortPosition, "TOPBOTTOM")
                    ' Same calculation as the left/right case, using Y distances between A and B.
                    Dim LengthOfExtensionArc As Double = System.Math.Abs(BPortPosition.Y - APortPosition.Y) - (ExtensionLength * Math.Abs(blk.ScaleFactors.X))

                    If System.Math.Abs(LengthOfExtensionArc) < 0.1 / Consta Then
                        ExtensionLength = FindLengthOfExtensionByIntersection(acTrans, blk, BPortPosition, "TOPBOTTOM")
                        ExtensionLength = ExtensionLength * Consta
                        LengthOfExtensionArc = System.Math.Abs(BPortPosition.Y - APortPosition.Y) - (ExtensionLength * Math.Abs(blk.ScaleFactors.X))
                    End If

                    Dim LengthOfArc As Double = (2 * LengthOfExtensionArc) + (ExtensionLength * Math.Abs(blk.ScaleFactors.X))

                    ' A lies above B, so the point is placed LengthOfArc above B; otherwise it
                    ' goes the same distance below.
                    If APortPosition.Y > BPortPosition.Y Then
                        'The SecBPort is to the TOP
                        SecBportPositionStr = "TOP"
                        Dim UpdatedPointPos As Point3d = New Point3d(BPortPosition.X, BPortPosition.Y + LengthOfArc, 0)
                        If SecBportPosition <> UpdatedPointPos Then
                            SecBportPosition = UpdatedPointPos
                        End If
                        DrawSnapPoint(SecBportPosition, e, False)
                    Else
                        'The SecBPort is to the BOTTOM
                        SecBportPositionStr = "BOTTOM"
                        Dim UpdatedPointPos As Point3d = New Point3d(BPortPosition.X, BPortPosition.Y - LengthOfArc, 0)
                        If SecBportPosition <> UpdatedPointPos Then
                            SecBportPosition = UpdatedPointPos
                        End If
                        DrawSnapPoint(SecBportPosition, e, False)
                    End If
                End If
                'For Updating SecBoId when inserted from the Devicelist

                If SecBPortObjID <> blk.ObjectId Then
                    ' This runs whenever exactly one B port is found, even if neither orientation
                    ' test matched. DrawSnappointForBPortAndStackedSymbol checks this ID before it
                    ' uses SecBportPosition.
                    SecBPortObjID = blk.ObjectId
                End If
            End If
        End If
    End Sub 'FindAndDrawSnapPointForSecBPort

End Class 'CreateConnection
