' Helpers for routing a connection line between symbol ports, all on one partial class that shares
' its clearance values, symbol extents and settings fields. Two methods work out an axis-aligned
' direction for a port line: one from two points inside a block reference, the other from a line
' that touches the polyline's start. The other methods use such a direction to trim a symbol's box
' by the clearance, to push a port point outside a bounding box, or to test a polyline against a
' box. One method puts an extension line on the fluid layer, creating the layer if it is missing.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports AC = Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_Instrum
Imports HyDrawCAD_CommonFunctions
Imports HDImportSymbol

Partial Public Class CreateConnection

#Region "Newly added functions"
    ''' <summary>
    ''' Maps the first two ids of objidcOL to points in world space through BlkRef's transform and
    ''' returns an axis direction between them, vertical when their X values differ by less than
    ''' 0.01. If Pt1 touches either end of pl, the vector points toward Pt1, otherwise toward Pt2.
    ''' For example, Pt1=(5,10) on pl and Pt2=(5,2) give +Y. Any exception, such as fewer than two
    ''' ids, is swallowed and leaves PortLineVector as the caller passed it.
    ''' </summary>
    Private Sub GetPortLineVectorForExtPort(ByVal objidcOL As ObjectIdCollection, ByVal acTrans As Transaction, ByVal pl As Polyline, ByVal BlkRef As BlockReference, ByVal Otol As Tolerance, ByRef PortLineVector As Vector3d)
        Try
            Dim BlkRef3 As BlockReference = acTrans.GetObject(objidcOL(0), OpenMode.ForRead)
            Dim BlkRef4 As BlockReference = acTrans.GetObject(objidcOL(1), OpenMode.ForRead)
            Dim Pt1 As Point3d = BlkRef3.Position.TransformBy(BlkRef.BlockTransform)
            Dim Pt2 As Point3d = BlkRef4.Position.TransformBy(BlkRef.BlockTransform)
            Dim StartInsertionPointForAPort As Boolean = False
            If Pt1.IsEqualTo(pl.StartPoint, Otol) Or Pt1.IsEqualTo(pl.EndPoint, Otol) Then
                StartInsertionPointForAPort = True
            End If
            If Math.Abs(Pt1.X - Pt2.X) < 0.01 Then
                If Pt1.Y > Pt2.Y Then
                    If StartInsertionPointForAPort Then
                        PortLineVector = Vector3d.YAxis
                    Else
                        PortLineVector = Vector3d.YAxis.Negate
                    End If
                Else
                    If StartInsertionPointForAPort Then
                        PortLineVector = Vector3d.YAxis.Negate
                    Else
                        PortLineVector = Vector3d.YAxis
                    End If
                End If
            Else
                If Pt1.X > Pt2.X Then
                    If StartInsertionPointForAPort Then
                        PortLineVector = Vector3d.XAxis
                    Else
                        PortLineVector = Vector3d.XAxis.Negate
                    End If
                Else
                    If StartInsertionPointForAPort Then
                        PortLineVector = Vector3d.XAxis.Negate
                    Else
                        PortLineVector = Vector3d.XAxis
                    End If
                End If
            End If
        Catch ex As System.Exception
        End Try
    End Sub
    ''' <summary>
    ''' A box whose corners are equal has no area and counts as no intersection.
    ''' </summary>
    Private Function LineIntersectsBox(ByVal Box As Extents3d, ByVal Pl As Polyline) As Boolean
        If Box.MaxPoint.IsEqualTo(Box.MinPoint) Then Return False
        Dim boxPline As New Polyline
        boxPline.SetDatabaseDefaults()
        ' Each insert at index 1 pushes the earlier vertices back, so the final order is
        ' (minX,minY), (minX,maxY), (maxX,maxY), (maxX,minY), which still traces the rectangle.
        boxPline.AddVertexAt(0, New Point2d(Box.MinPoint.X, Box.MinPoint.Y), 0, 0, 0)
        boxPline.AddVertexAt(1, New Point2d(Box.MaxPoint.X, Box.MinPoint.Y), 0, 0, 0)
        boxPline.AddVertexAt(1, New Point2d(Box.MaxPoint.X, Box.MaxPoint.Y), 0, 0, 0)
        boxPline.AddVertexAt(1, New Point2d(Box.MinPoint.X, Box.MaxPoint.Y), 0, 0, 0)
        boxPline.Closed = True
        Dim IsIntersect As Boolean = CheckIntersection(Pl, boxPline)
        ' The temporary rectangle is never added to the database, so it is disposed here.
        boxPline.Dispose()
        Return IsIntersect
    End Function
    ''' <summary>
    ''' lineobj is late-bound and must expose StartPoint and EndPoint. The result points along the
    ''' line toward whichever of its ends meets pl.StartPoint within 0.01. For example, a line from
    ''' (0,0) to (0,8) whose end meets pl's start gives +Y. If neither end meets it, the zero vector
    ''' is returned.
    ''' </summary>
    Private Function GetPortLineVector(ByVal lineobj As Object, ByVal pl As Polyline) As Vector3d
        Dim PortLineVector As Vector3d
        Dim Otol As New Autodesk.AutoCAD.Geometry.Tolerance(0.01, 0.01)
        If lineobj.StartPoint.IsEqualTo(pl.StartPoint, Otol) Then
            If Math.Abs(lineobj.StartPoint.X - lineobj.EndPoint.X) < 0.01 Then
                If lineobj.StartPoint.Y < lineobj.EndPoint.Y Then
                    PortLineVector = Vector3d.YAxis.Negate
                Else
                    PortLineVector = Vector3d.YAxis
                End If
            Else
                If lineobj.StartPoint.X < lineobj.EndPoint.X Then
                    PortLineVector = Vector3d.XAxis.Negate
                Else
                    PortLineVector = Vector3d.XAxis
                End If
            End If
        Else
            If lineobj.EndPoint.IsEqualTo(pl.StartPoint, Otol) Then
                If Math.Abs(lineobj.StartPoint.X - lineobj.EndPoint.X) < 0.01 Then
                    If lineobj.StartPoint.Y < lineobj.EndPoint.Y Then
                        PortLineVector = Vector3d.YAxis
                    Else
                        PortLineVector = Vector3d.YAxis.Negate
                    End If
                Else
                    If lineobj.StartPoint.X < lineobj.EndPoint.X Then
                        PortLineVector = Vector3d.XAxis
                    Else
                        PortLineVector = Vector3d.XAxis.Negate
                    End If
                End If
            End If
        End If
        Return PortLineVector
    End Function
    ''' <summary>
    ''' Gives the minimum symbol clearance to port line in direction of symbol away from symbol
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GiveToleranceToPortLine(ByVal portLineVector As Vector3d, ByVal MaxP As Point3d, ByVal MinP As Point3d) As Polyline
        Dim Pll As New Polyline
        If portLineVector.IsEqualTo(Vector3d.YAxis) Then
            Pll.AddVertexAt(0, New Point2d(MinP.X, MinP.Y), 0, 0, 0)
            Pll.AddVertexAt(1, New Point2d(MaxP.X, MinP.Y), 0, 0, 0)
            Pll.AddVertexAt(2, New Point2d(MaxP.X, MaxP.Y - MinimumSymbolClearance), 0, 0, 0)
            Pll.AddVertexAt(3, New Point2d(MinP.X, MaxP.Y - MinimumSymbolClearance), 0, 0, 0)
            Pll.AddVertexAt(4, New Point2d(MinP.X, MinP.Y), 0, 0, 0)
        ElseIf portLineVector.IsEqualTo(Vector3d.YAxis.Negate) Then
            Pll.AddVertexAt(0, New Point2d(MinP.X, MinP.Y + MinimumSymbolClearance), 0, 0, 0)
            Pll.AddVertexAt(1, New Point2d(MaxP.X, MinP.Y + MinimumSymbolClearance), 0, 0, 0)
            Pll.AddVertexAt(2, New Point2d(MaxP.X, MaxP.Y), 0, 0, 0)
            Pll.AddVertexAt(3, New Point2d(MinP.X, MaxP.Y), 0, 0, 0)
            Pll.AddVertexAt(4, New Point2d(MinP.X, MinP.Y + MinimumSymbolClearance), 0, 0, 0)
        ElseIf portLineVector.IsEqualTo(Vector3d.XAxis) Then
            Pll.AddVertexAt(0, New Point2d(MinP.X, MinP.Y), 0, 0, 0)
            Pll.AddVertexAt(1, New Point2d(MaxP.X - MinimumSymbolClearance, MinP.Y), 0, 0, 0)
            Pll.AddVertexAt(2, New Point2d(MaxP.X - MinimumSymbolClearance, MaxP.Y), 0, 0, 0)
            Pll.AddVertexAt(3, New Point2d(MinP.X, MaxP.Y), 0, 0, 0)
            Pll.AddVertexAt(4, New Point2d(MinP.X, MinP.Y), 0, 0, 0)
        ElseIf portLineVector.IsEqualTo(Vector3d.XAxis.Negate) Then
            Pll.AddVertexAt(0, New Point2d(MinP.X + MinimumSymbolClearance, MinP.Y), 0, 0, 0)
            Pll.AddVertexAt(1, New Point2d(MaxP.X, MinP.Y), 0, 0, 0)
            Pll.AddVertexAt(2, New Point2d(MaxP.X, MaxP.Y), 0, 0, 0)
            Pll.AddVertexAt(3, New Point2d(MinP.X + MinimumSymbolClearance, MaxP.Y), 0, 0, 0)
            Pll.AddVertexAt(4, New Point2d(MinP.X + MinimumSymbolClearance, MinP.Y), 0, 0, 0)
        End If
        Return Pll
    End Function
    Private Sub AddingLayerToSecBPort(ByVal acTrans As Transaction, ByRef SecBPortExtensionline As Line)
        ' Open the Layer table for write
        Dim acLyrTbl As LayerTable
        ' Opened for write because a missing layer is added below.
        acLyrTbl = acTrans.GetObject(acDocument.Database.LayerTableId, OpenMode.ForWrite)

        Dim sLayerName As String = "ISO_LIN_FLU"

        If acLyrTbl.Has(sLayerName) = True Then
            SecBPortExtensionline.Layer = sLayerName
        Else
            ' The colour chosen in this branch goes on the line itself, not on the new layer
            ' record.
            Dim acLyrTblRec As New LayerTableRecord
            acLyrTblRec.Name = sLayerName
            ' Settings are loaded on first use and kept in the shared field for later calls.
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = CUtility.ReadData(acDocument)
            End If
            If ObjSettingsutility.ChangeSymbolColor = True Then
                SecBPortExtensionline.Color = Color.FromColorIndex(ColorMethod.None, 7)
            Else
                Dim clsLayerSetting As New LayerSettings
                Dim sCurrentLayerColor As String = clsLayerSetting.ReadLayerColorFromLayerXData(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument, acTrans, sLayerName)
                ' Convert.ToInt16 throws if the stored colour text is not a whole number in Short
                ' range.
                Dim iLayerCol As Short = Convert.ToInt16(sCurrentLayerColor)
                SecBPortExtensionline.Color = Color.FromColorIndex(ColorMethod.None, iLayerCol)
            End If
            ' The record has to be in the table and the transaction before the line's Layer can
            ' name it.
            acLyrTbl.Add(acLyrTblRec)
            acTrans.AddNewlyCreatedDBObject(acLyrTblRec, True)
            SecBPortExtensionline.Layer = sLayerName
        End If
    End Sub
    ''' <summary>
    ''' Moves PortPoint along Direction onto the matching side of Bound, setting Z to 0, then pushes
    ''' it further out by a clearance. For example, Bound (0,0)-(10,10), PortPoint (10,4), +X and a
    ''' clearance of 3 give (13,4,0). If Direction is not one of the four axes, no projection
    ''' happens and PortPoint itself is displaced.
    ''' </summary>
    Private Function GetPointAwayFromBoundingBox(Bound As Extents3d, PortPoint As Point3d, Direction As Vector3d) As Point3d
        Dim AwayImpPtFromBound As Point3d = PortPoint
        If Direction.IsCodirectionalTo(Vector3d.XAxis) Then
            AwayImpPtFromBound = New Point3d(Bound.MaxPoint.X, PortPoint.Y, 0)
        ElseIf Direction.IsCodirectionalTo(Vector3d.XAxis.Negate) Then
            AwayImpPtFromBound = New Point3d(Bound.MinPoint.X, PortPoint.Y, 0)
        ElseIf Direction.IsCodirectionalTo(Vector3d.YAxis) Then
            AwayImpPtFromBound = New Point3d(PortPoint.X, Bound.MaxPoint.Y, 0)
        ElseIf Direction.IsCodirectionalTo(Vector3d.YAxis.Negate) Then
            AwayImpPtFromBound = New Point3d(PortPoint.X, Bound.MinPoint.Y, 0)
        End If
        ' Bounds equal to FirstSymbolExtents use the first symbol's port flag, and any other
        ' bounds use the second symbol's flag. When that flag is set, SymbolClearance is used,
        ' otherwise SymbolClearanceWOTol.
        If Bound.IsEqualTo(FirstSymbolExtents) Then
            If IsFirstSymConPortOnBoundingBox Then
                Return AwayImpPtFromBound.TransformBy(Matrix3d.Displacement(Direction.MultiplyBy(SymbolClearance)))
            Else
                Return AwayImpPtFromBound.TransformBy(Matrix3d.Displacement(Direction.MultiplyBy(SymbolClearanceWOTol)))
            End If
        Else
            If IsSecSymConPortOnBoundingBox Then
                Return AwayImpPtFromBound.TransformBy(Matrix3d.Displacement(Direction.MultiplyBy(SymbolClearance)))
            Else
                Return AwayImpPtFromBound.TransformBy(Matrix3d.Displacement(Direction.MultiplyBy(SymbolClearanceWOTol)))
            End If
        End If
    End Function
#End Region

End Class
