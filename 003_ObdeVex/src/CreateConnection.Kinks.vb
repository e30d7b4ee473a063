' Removes small kinks from connection polylines between symbols in an AutoCAD drawing, and
' provides helpers that order stacked symbols and locate a block's B port.
' RemoveKinkFromConnectionLine finds a short middle segment in a six-vertex connection. It then
' either moves one attached symbol or slides an attached connection point by that segment's
' vector, trying the end that is off the grid first. Symbol moves go through
' MoveSymbolEitherFirstOrSecond and MoveSymbolWithOutCreatingNewKink. These accept a move only if
' it leaves fewer kinked connections on that symbol than before, judged by the kink tests at the
' end. Symbol moves happen in the transaction RemoveKinkFromConnectionLine opens and are committed
' or aborted with it; the two stack sorters write the class fields StackMaxPoint and
' StackMinPoint.
Imports System
Imports Exception = System.Exception
Imports System.Collections.Generic
Imports System.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_CommonFunction.CommFunctions
Imports HyDrawCAD_DataInterface
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_ObjectsManager

Partial Public Class CreateConnection

#Region "Global variables Declaration"

#End Region

#Region "Private Functions"

    '========================  Find  Max point and Min Point of Stacked symbol Start ========================================
    Private Sub SortStackedSymAccToPos2(acTrans As Transaction, ByRef SymbolIDs As ObjectIdCollection, StackSide As Integer)
        ' purpose: Sorting Symbol IDS according to their y and x position dumbell , pipe riser, etc
        ' arguments: 
        ' StackSide: Shows positon
        '1> Shows Stacking side
        '2> Shows Row
        ' SymbolIDs: symbol Ids of stacked symbol
        ' Stack side 1: Symbols stacked at Side of Pipe development
        ' Stack side 2: Symbols stacked at Side of Pipe development
        ' Stack side 3: Symbols stacked at Side of Pipe development
        ' Stack side 4: Symbols stacked at Side of Pipe development
        Dim oSymStdIDs As ObjectIdCollection
        ' The sorted order is built in a new collection; at the end the caller's ByRef variable is
        ' pointed at it and the original collection object is cleared, so any other reference to
        ' that object sees it empty.
        oSymStdIDs = New ObjectIdCollection
        Dim iRow = 0
        Dim bIsPortDefFound As Boolean = False
        ' The row number is read only from the first symbol's XData under FlipAndRotate and
        ' applied to every symbol; that symbol must carry this XData, since a Nothing buffer makes
        ' GetEnumerator throw.
        Dim oFlowBlockref As BlockReference = acTrans.GetObject(SymbolIDs.Item(0), OpenMode.ForRead)
        Dim acResBuf As ResultBuffer
        acResBuf = oFlowBlockref.GetXDataForApplication("FlipAndRotate")
        Dim typval As TypedValue
        Dim resBufEnum As ResultBufferEnumerator = acResBuf.GetEnumerator()
        While resBufEnum.MoveNext()
            typval = resBufEnum.Current
            ' 1070 is the DXF group code for a 16-bit integer. The loop does not stop, so when
            ' several 1070 values exist the last one becomes iRow, unlike SortStackedSymAccToPos1,
            ' which keeps the first.
            If typval.TypeCode.ToString().Equals("1070") Then
                iRow = CInt(typval.Value)
            End If
        End While

        Dim oSymbolPosDic As Dictionary(Of Double, ObjectId)
        oSymbolPosDic = New Dictionary(Of Double, ObjectId)
        Dim pSymbolId As ObjectId
        Dim pBlkRef As BlockReference
        Dim MaxPoint As Point3d
        For Each pSymbolId In SymbolIDs
            pBlkRef = acTrans.GetObject(pSymbolId, OpenMode.ForRead)
            'Find position of every symbol
            MaxPoint = pBlkRef.GeometryExtentsBestFit.MaxPoint
            ' Row parity picks the sort axis: for sides 1 and 2 an even row sorts by Y and an odd
            ' row by X, and sides 3 and 4 are the reverse. Example: side 3 with row 1 sorts by
            ' MaxPoint.Y, and with row 2 by MaxPoint.X. A row of 0 or less uses Y for sides 1 and
            ' 2 and X for sides 3 and 4.
            If iRow > 0 Then
                If (StackSide = 1 And iRow Mod 2 = 0) Or (StackSide = 2 And iRow Mod 2 = 0) Or (StackSide = 3 And iRow Mod 2 = 1) Or (StackSide = 4 And iRow Mod 2 = 1) Then
                    ' Keys are coordinates, so two symbols sharing the same coordinate on the
                    ' chosen axis make Add throw, and nothing here catches it. A StackSide outside
                    ' 1 to 4 adds nothing.
                    oSymbolPosDic.Add(MaxPoint.Y, pSymbolId)
                ElseIf (StackSide = 1 And iRow Mod 2 = 1) Or (StackSide = 2 And iRow Mod 2 = 1) Or (StackSide = 3 And iRow Mod 2 = 0) Or (StackSide = 4 And iRow Mod 2 = 0) Then
                    oSymbolPosDic.Add(MaxPoint.X, pSymbolId)
                End If

            Else
                If (StackSide = 1 Or StackSide = 2) Then
                    oSymbolPosDic.Add(MaxPoint.Y, pSymbolId)
                ElseIf (StackSide = 3 Or StackSide = 4) Then
                    oSymbolPosDic.Add(MaxPoint.X, pSymbolId)
                End If

            End If

        Next


        'sort  Max point as per descending order
        Dim Sides As List(Of Double)
        Sides = oSymbolPosDic.Keys.ToList()
        ' Keys are sorted ascending, then read backwards for sides 1 and 3 and forwards for sides
        ' 2 and 4. Example: side 1 with Y keys 10, 30, 20 gives 30, 20, 10, so the highest symbol
        ' comes first.
        Sides.Sort()
        Dim InK As Integer
        If StackSide = 1 Or StackSide = 3 Then
            For InK = Sides.Count - 1 To 0 Step -1
                oSymStdIDs.Add(oSymbolPosDic(Sides(InK)))
            Next
        ElseIf StackSide = 2 Or StackSide = 4 Then
            'sort  Max point as per asending order
            For Each Side In Sides
                oSymStdIDs.Add(oSymbolPosDic(Side))
            Next
        End If

        SymbolIDs.Clear()
        SymbolIDs = oSymStdIDs
        ' The first symbol's extents maximum becomes StackMaxPoint and the last symbol's extents
        ' minimum becomes StackMinPoint, so the two fields span the stack in sort order; an empty
        ' result makes Item(0) throw.
        Dim oBlockRef As BlockReference = acTrans.GetObject(SymbolIDs.Item(0), OpenMode.ForRead)
        StackMaxPoint = oBlockRef.GeometryExtentsBestFit.MaxPoint

        Dim oLastBlkRef As BlockReference = acTrans.GetObject(SymbolIDs.Item(SymbolIDs.Count - 1), OpenMode.ForRead)
        StackMinPoint = oLastBlkRef.GeometryExtentsBestFit.MinPoint


    End Sub
    ''' <summary>
    ''' Performs the same ordering as SortStackedSymAccToPos2, except that the row comes from the
    ''' first 1070 XData value and the two references read for the stack extents are disposed once
    ''' their points are copied.
    ''' </summary>
    Private Sub SortStackedSymAccToPos1(acTrans As Transaction, ByRef SymbolIDs As ObjectIdCollection, StackSide As Integer)
        ' purpose: Sorting Symbol IDS according to their y and x position dumbell , pipe riser, etc
        ' arguments: 
        ' StackSide: Shows positon
        '1> Shows Stacking side
        '2> Shows Row
        ' SymbolIDs: symbol Ids of stacked symbol
        ' Stack side 1: Symbols stacked at Side of Pipe development
        ' Stack side 2: Symbols stacked at Side of Pipe development
        ' Stack side 3: Symbols stacked at Side of Pipe development
        ' Stack side 4: Symbols stacked at Side of Pipe development
        Dim oSymStdIDs As ObjectIdCollection
        oSymStdIDs = New ObjectIdCollection
        Dim iRow = 0
        Dim bIsPortDefFound As Boolean = False
        Dim oFlowBlockref As BlockReference = acTrans.GetObject(SymbolIDs.Item(0), OpenMode.ForRead)
        Dim acResBuf As ResultBuffer
        acResBuf = oFlowBlockref.GetXDataForApplication("FlipAndRotate")
        Dim typval As TypedValue
        Dim resBufEnum As ResultBufferEnumerator = acResBuf.GetEnumerator()
        While resBufEnum.MoveNext()
            typval = resBufEnum.Current
            If typval.TypeCode.ToString().Equals("1070") Then
                iRow = CInt(typval.Value)
                ' Leaving the loop here makes the first 1070 value win.
                Exit While
            End If
        End While

        Dim oSymbolPosDic As Dictionary(Of Double, ObjectId)
        oSymbolPosDic = New Dictionary(Of Double, ObjectId)
        Dim pSymbolId As ObjectId
        Dim pBlkRef As BlockReference
        Dim MaxPoint As Point3d
        For Each pSymbolId In SymbolIDs
            pBlkRef = acTrans.GetObject(pSymbolId, OpenMode.ForRead)
            'Find position of every symbol
            MaxPoint = pBlkRef.GeometryExtentsBestFit.MaxPoint
            If iRow > 0 Then
                If (StackSide = 1 And iRow Mod 2 = 0) Or (StackSide = 2 And iRow Mod 2 = 0) Or (StackSide = 3 And iRow Mod 2 = 1) Or (StackSide = 4 And iRow Mod 2 = 1) Then
                    oSymbolPosDic.Add(MaxPoint.Y, pSymbolId)
                ElseIf (StackSide = 1 And iRow Mod 2 = 1) Or (StackSide = 2 And iRow Mod 2 = 1) Or (StackSide = 3 And iRow Mod 2 = 0) Or (StackSide = 4 And iRow Mod 2 = 0) Then
                    oSymbolPosDic.Add(MaxPoint.X, pSymbolId)
                End If

            Else
                If (StackSide = 1 Or StackSide = 2) Then
                    oSymbolPosDic.Add(MaxPoint.Y, pSymbolId)
                ElseIf (StackSide = 3 Or StackSide = 4) Then
                    oSymbolPosDic.Add(MaxPoint.X, pSymbolId)
                End If

            End If

        Next


        'sort  Max point as per descending order
        Dim Sides As List(Of Double)
        Sides = oSymbolPosDic.Keys.ToList()
        Sides.Sort()
        Dim InK As Integer
        If StackSide = 1 Or StackSide = 3 Then
            For InK = Sides.Count - 1 To 0 Step -1
                oSymStdIDs.Add(oSymbolPosDic(Sides(InK)))
            Next
        ElseIf StackSide = 2 Or StackSide = 4 Then
            'sort  Max point as per asending order
            For Each Side In Sides
                oSymStdIDs.Add(oSymbolPosDic(Side))
            Next
        End If

        SymbolIDs.Clear()
        SymbolIDs = oSymStdIDs
        Dim oBlockRef As BlockReference = acTrans.GetObject(SymbolIDs.Item(0), OpenMode.ForRead)
        StackMaxPoint = oBlockRef.GeometryExtentsBestFit.MaxPoint
        ' Point3d is a value type, so the field keeps its copy after the reference is disposed.
        oBlockRef.Dispose()
        Dim oLastBlkRef As BlockReference = acTrans.GetObject(SymbolIDs.Item(SymbolIDs.Count - 1), OpenMode.ForRead)
        StackMinPoint = oLastBlkRef.GeometryExtentsBestFit.MinPoint
        oLastBlkRef.Dispose()

    End Sub
    ''' <summary>
    ''' Returns the world position of the nested block whose PORT_NAME attribute resolves to port B
    ''' through GetPortNameOfShape. A nested position is in the definition's coordinates, so it is
    ''' transformed by the outer reference's BlockTransform.
    ''' </summary>
    Private Function FindFirstBportPosition(blk As BlockReference, acTrans As Transaction) As Point3d
        Dim oBlkTblRec As BlockTableRecord
        oBlkTblRec = acTrans.GetObject(blk.BlockTableRecord, OpenMode.ForRead)
        Dim oBportPos As New Point3d
        Dim iBportCount As Integer = 0
        For Each id As ObjectId In oBlkTblRec
            Dim oEnt As DBObject
            oEnt = acTrans.GetObject(id, OpenMode.ForRead)
            If TypeOf oEnt Is BlockReference Then
                Dim acBlkRef As BlockReference = oEnt

                Dim oATRColl = acBlkRef.AttributeCollection
                For I As Integer = 0 To oATRColl.Count - 1
                    Dim oAttref As AttributeReference
                    oAttref = acTrans.GetObject(oATRColl(I), OpenMode.ForRead)
                    If oAttref.Tag.ToUpperInvariant = "PORT_NAME" Then
                        Dim PortName As String = String.Empty
                        Dim OtherName As String = String.Empty
                        PublicFunctions.GetPortNameOfShape(acTrans, oAttref, PortName, OtherName)
                        If PortName.Equals("B") Then
                            oBportPos = acBlkRef.Position.TransformBy(blk.BlockTransform)
                            iBportCount = iBportCount + 1
                        End If

                    End If
                Next
            End If
            oEnt.Dispose()
        Next

        ' The position is returned only when exactly one B port exists; with none or several the
        ' result is never assigned, so the caller receives the default Point3d at the origin.
        If iBportCount = 1 Then
            FindFirstBportPosition = oBportPos

        Else
            ' No Port found so its Stacked dumbell
            ' for Dumbell is port position to the min point of dumbell

        End If

    End Function
    ''' <summary>
    ''' Copies the polyline's vertices in order; RemoveKinkFromConnectionLine and
    ''' IsKinkExistInConnectionLine work on this list.
    ''' </summary>
    Private Function GetConnectionVertices(conline As Polyline) As List(Of Point3d)
        Dim VertexPoints As New List(Of Point3d)
        For I As Integer = 0 To conline.NumberOfVertices - 1
            VertexPoints.Add(conline.GetPoint3dAt(I))
        Next

        GetConnectionVertices = VertexPoints
    End Function
    ''' <summary>
    ''' Returns True when no kink was found or it was removed, and False when a kink was found but
    ''' no move or slide succeeded, or when an exception escaped before the transaction began, since
    ''' the outer Catch leaves the default result.
    ''' </summary>
    Public Function RemoveKinkFromConnectionLine(ByVal conpline As Polyline) As Boolean

        Try
            ' The Connection record tells what each end is attached to; the polyline itself is
            ' reopened in the new transaction through the record's ObjectId.
            Dim oConnection As Connection = ConnectionsManager.GetConnection(acDocument, conpline.ObjectId)
            Dim bIsConnectionFree As Boolean = True
            Dim oConnectionId As ObjectId = oConnection.ObjectId
            Dim acTrans As Transaction

            acTrans = acDocument.TransactionManager.StartTransaction()
            Try
                Dim acPLine As Polyline
                acPLine = acTrans.GetObject(oConnectionId, OpenMode.ForRead)

                Dim vertexCol As List(Of Point3d) = GetConnectionVertices(acPLine)

                ' Only six-vertex lines are handled, and the segment from vertex 2 to vertex 3 is
                ' taken as the kink; lines with any other vertex count are committed unchanged and
                ' reported free.
                If vertexCol.Count = 6 Then

                    Dim kinkStart = vertexCol(2)
                    Dim kinkEnd = vertexCol(3)
                    Dim dist As Double = kinkStart.DistanceTo(kinkEnd)
                    ' Truncates the length to four decimals before comparing, so noise below
                    ' 0.0001 cannot push a length past the threshold. Example: 0.123456 becomes
                    ' 1234.56, Fix gives 1234, result 0.1234. A length equal to KinkThreshold
                    ' counts as a kink here.
                    dist = CInt(Fix(dist * 10000)) / 10000
                    If dist <= KinkThreshold Then
                        ' From here the result stays False unless a move or slide below succeeds,
                        ' so an end with nothing attached leaves the kink and returns False.
                        bIsConnectionFree = False
                        ' Know where all symbol is attached so delete kink accordingly
                        Dim vector As Vector3d = kinkStart.GetVectorTo(kinkEnd)

                        Dim isStartSymbolSnapGrid As Boolean
                        Dim isEndSymbolSnapGrid As Boolean


                        '1 kink point is (0,1,2,3)
                        ' 2 kink point is (0,1,2,3,4,5)

                        Dim StartSymbolId As ObjectId = If(oConnection.isStartContsToSymbol, oConnection.StartConnectedToSymbolID, If(oConnection.isStartContsToConnection, oConnection.StartConnectedToConnectionID, New ObjectId()))
                        Dim EndSymbolId As ObjectId = If(oConnection.isEndContsToSymbol, oConnection.EndConnectedToSymbolID, If(oConnection.isEndContsToConnection, oConnection.EndConnectedToConnectionID, New ObjectId()))

                        ' Both ends must be attached, because the correction moves one end's
                        ' object or slides its connection point.
                        If (Not StartSymbolId.IsNull AndAlso Not EndSymbolId.IsNull) Then
                            Dim StartSym As Entity = CType(acTrans.GetObject(StartSymbolId, OpenMode.ForRead), Entity)
                            Dim endSym As Entity = CType(acTrans.GetObject(EndSymbolId, OpenMode.ForRead), Entity)

                            ' With two symbols, the start side moves along the kink vector and the
                            ' end side along its negation. The symbol off the grid is tried first
                            ' so grid-aligned symbols stay put; when both share the same grid
                            ' state, a port symbol at the end is tried first, otherwise the start
                            ' symbol.
                            If TypeOf StartSym Is BlockReference AndAlso TypeOf endSym Is BlockReference Then
                                isStartSymbolSnapGrid = IsSymbolSnapOnGrid(StartSym)
                                isEndSymbolSnapGrid = IsSymbolSnapOnGrid(endSym)

                                If isStartSymbolSnapGrid = isEndSymbolSnapGrid Then
                                    If oSymProp.IsPortSymbol(endSym) Then
                                        ' The end symbol takes the negated vector, shifting it
                                        ' from vertex 3 back toward vertex 2.
                                        bIsConnectionFree = MoveSymbolEitherFirstOrSecond(endSym, StartSym, vector.Negate, False, acTrans)
                                    Else
                                        bIsConnectionFree = MoveSymbolEitherFirstOrSecond(StartSym, endSym, vector, True, acTrans)
                                    End If
                                ElseIf isStartSymbolSnapGrid = True AndAlso isEndSymbolSnapGrid = False Then
                                    bIsConnectionFree = MoveSymbolEitherFirstOrSecond(endSym, StartSym, vector.Negate, False, acTrans)
                                ElseIf isStartSymbolSnapGrid = False AndAlso isEndSymbolSnapGrid = True Then
                                    bIsConnectionFree = MoveSymbolEitherFirstOrSecond(StartSym, endSym, vector, True, acTrans)
                                End If
                            ElseIf TypeOf StartSym Is BlockReference AndAlso TypeOf endSym Is Polyline Then
                                bIsConnectionFree = SlideConnectionPoint(acPLine, CType(endSym, Polyline), vector.Negate, False)
                                If bIsConnectionFree = False Then
                                    bIsConnectionFree = MoveSymbolWithOutCreatingNewKink(StartSym, vector, True, acTrans)
                                End If
                            ElseIf TypeOf StartSym Is Polyline AndAlso TypeOf endSym Is BlockReference Then
                                bIsConnectionFree = SlideConnectionPoint(acPLine, CType(StartSym, Polyline), vector, True)
                                If bIsConnectionFree = False Then
                                    bIsConnectionFree = MoveSymbolWithOutCreatingNewKink(endSym, vector.Negate, False, acTrans)
                                End If
                            ElseIf TypeOf StartSym Is Polyline AndAlso TypeOf endSym Is Polyline Then
                                bIsConnectionFree = SlideConnectionPoint(acPLine, CType(StartSym, Polyline), vector, True)
                                If bIsConnectionFree = False Then
                                    bIsConnectionFree = SlideConnectionPoint(acPLine, CType(endSym, Polyline), vector.Negate, False)
                                End If
                            End If

                        End If
                    End If
                End If

                ' Commits whatever moves succeeded; an exception instead aborts, undoing symbol
                ' moves made in this transaction, and the current flag is still returned.
                acTrans.Commit()

            Catch ex As Exception
                acTrans.Abort()

            Finally
                acTrans.Dispose()

            End Try

            Return bIsConnectionFree
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Check symbol is snapped to grid or not.
    ''' </summary>
    ''' <param name="Symbol">Symbole blockreference.</param>
    ''' <returns>If symbol is snapped to grid, function return TRUE; otherwise FALSE</returns>
    ''' <remarks></remarks>
    Private Function IsSymbolSnapOnGrid(ByVal Symbol As BlockReference) As Boolean
        'Drawing Connection lateraly not moving symbols if it is on OSnap
        Try

            ' Any exception leaves the default result, False.
            Dim dGridX As Double = 0
            Dim dGridY As Double = 0
            Dim oUnit As New Point2d()
            ' GRIDUNIT holds the grid spacing in X and Y as a 2D point.
            oUnit = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("GRIDUNIT")
            dGridX = oUnit.X
            dGridY = oUnit.Y
            Dim oSymbolPos As Point3d = Symbol.Position

            ' Math.Abs is needed because Mod keeps the dividend's sign: -20.5 Mod 10 is -0.5. A
            ' remainder near 0 or near a full step both count as on grid within 0.001, so X of
            ' 19.9999999 with step 10 gives 9.9999999 and is accepted. A zero spacing gives NaN,
            ' and the symbol is reported off grid.
            Dim dx As Double = Math.Abs(oSymbolPos.X Mod dGridX)
            Dim dy As Double = Math.Abs(oSymbolPos.Y Mod dGridY)

            If (dx < 0.001 OrElse Math.Abs(dx - dGridX) < 0.001) AndAlso
                (dy < 0.001 OrElse Math.Abs(dy - dGridY) < 0.001) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Tries FirstSymbol with the vector and, only if that is refused, SecondSymbol with the
    ''' negated vector and the opposite end flag, so at most one symbol moves; an exception yields
    ''' False.
    ''' </summary>
    Private Function MoveSymbolEitherFirstOrSecond(ByVal FirstSymbol As BlockReference, ByVal SecondSymbol As BlockReference, ByVal vector As Vector3d, ByVal isStart As Boolean, ByVal acTrans As Transaction) As Boolean
        Try
            Dim bIsMoving As Boolean = MoveSymbolWithOutCreatingNewKink(FirstSymbol, vector, isStart, acTrans)

            If Not bIsMoving Then
                bIsMoving = MoveSymbolWithOutCreatingNewKink(SecondSymbol, vector.Negate, Not isStart, acTrans)
            End If

            Return bIsMoving
        Catch ex As Exception

        End Try
    End Function
    Private Function MoveSymbolWithOutCreatingNewKink(ByVal Symbol As BlockReference, ByVal vector As Vector3d, ByVal fromStart As Boolean, ByVal acTrans As Transaction) As Boolean
        '=====
        'Without Creating new Kink
        '=====

        Try
            ' Moves the symbol by the vector only when that lowers the number of kinked
            ' connections on it; any exception yields False and no move.
            Dim ConPntList As New List(Of Point3d)
            Dim SymIdCol As New ObjectIdCollection()
            SymIdCol.Add(Symbol.ObjectId)

            Dim OtherEndSameSymConnectionids As New ObjectIdCollection()
            ConnectionsManager.GetAllConnections(acDocument).SelectAllConnectionsinSameSymbol(acDocument, Symbol.ObjectId, OtherEndSameSymConnectionids)

            ' With exactly one connection reported for the symbol, the move is applied without any
            ' kink check.
            If OtherEndSameSymConnectionids.Count = 1 Then
                Dim matrix As Matrix3d = Matrix3d.Displacement(vector)
                ' The symbol is open for read, so it is upgraded for the transform and downgraded
                ' afterwards, leaving it in the mode the caller opened it in.
                Symbol.UpgradeOpen()
                Symbol.TransformBy(matrix)
                Symbol.DowngradeOpen()

                Return True
            Else

                ' Kinks before the move are counted over all vertices with
                ' IsKinkExistInConnectionLine, while the simulated move checks only each
                ' connection's two end points.
                Dim KinkExistConnLine As Integer = 0
                Dim KinkExistAftrConnMoving As Integer = 0

                For Each conid As ObjectId In OtherEndSameSymConnectionids

                    Dim oPline As Polyline = acTrans.GetObject(conid, OpenMode.ForRead)
                    If IsKinkExistInConnectionLine(oPline) Then
                        KinkExistConnLine = KinkExistConnLine + 1
                    End If
                Next

                Dim matrix As Matrix3d = Matrix3d.Displacement(vector)

                For Each conid As ObjectId In OtherEndSameSymConnectionids

                    Dim oPline As Polyline = acTrans.GetObject(conid, OpenMode.ForRead)
                    Dim oConnection As Connection = ConnectionsManager.GetConnection(acDocument, conid)
                    ConPntList.Clear()

                    ' The end attached to this symbol is displaced by the move matrix and the
                    ' other end kept where it is, whatever it is attached to. A connection
                    ' attached to the symbol at neither end leaves the list empty and never counts
                    ' as kinked.
                    If oConnection.StartConnectedToSymbolID = Symbol.ObjectId Then
                        Dim StartSymbolConnectedPoint As Point3d = oPline.GetPoint3dAt(0)
                        StartSymbolConnectedPoint = StartSymbolConnectedPoint.TransformBy(matrix)
                        ConPntList.Add(StartSymbolConnectedPoint)
                        Dim EndPoint As Point3d = oPline.GetPoint3dAt(oPline.NumberOfVertices - 1)

                        If oConnection.isEndContsToConnection Then
                            ConPntList.Add(EndPoint)
                        ElseIf oConnection.isEndContsToSymbol Then
                            ConPntList.Add(EndPoint)
                        Else

                            ConPntList.Add(EndPoint)
                        End If
                    ElseIf oConnection.EndConnectedToSymbolID = Symbol.ObjectId Then

                        Dim vt4 As Point3d = oPline.GetPoint3dAt(0)

                        If oConnection.isStartContsToConnection Then
                            ConPntList.Add(vt4)
                        ElseIf oConnection.isStartContsToSymbol Then
                            ConPntList.Add(vt4)
                        Else
                            ConPntList.Add(vt4)
                        End If

                        vt4 = oPline.GetPoint3dAt(oPline.NumberOfVertices - 1)
                        vt4 = vt4.TransformBy(matrix)
                        ConPntList.Add(vt4)

                    End If
                    ' ConPntList is cleared for each connection, so each check covers only
                    ' the points of that connection. The loop stops once the new count reaches
                    ' the old one, because the move is already rejected then.
                    If IsKinkExistBwTwoConnectionPoints(ConPntList) Then
                        KinkExistAftrConnMoving = KinkExistAftrConnMoving + 1
                        If KinkExistAftrConnMoving >= KinkExistConnLine Then
                            Exit For
                        End If
                    End If
                Next

                ' The move is accepted only if it strictly lowers the count. Example: one kinked
                ' line before and none after gives 0 < 1, so the symbol moves; if no line was
                ' kinked before, 0 < 0 fails and the move is refused.
                If KinkExistAftrConnMoving < KinkExistConnLine Then
                    ' Make OK
                    Symbol.UpgradeOpen()
                    Symbol.TransformBy(matrix)
                    Symbol.DowngradeOpen()

                    Return True

                Else
                    Return False
                End If
            End If

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Reports a kink when any two consecutive vertices are closer than KinkThreshold but not
    ''' coincident; zero-length segments are skipped, and fewer than two vertices gives False.
    ''' Unlike RemoveKinkFromConnectionLine, a segment exactly KinkThreshold long is not a kink
    ''' here.
    ''' </summary>
    Private Function IsKinkExistInConnectionLine(ByVal ConnectionLine As Polyline) As Boolean
        Try
            Dim bIsKinkExist As Boolean = False

            Dim VertexPoints As List(Of Point3d) = GetConnectionVertices(ConnectionLine)

            For i As Integer = 0 To VertexPoints.Count - 1 - 1
                Dim point1 As Point3d = VertexPoints.Item(i)
                Dim point2 As Point3d = VertexPoints.Item(i + 1)
                Dim dist As Double = point1.DistanceTo(point2)

                If dist > 0 AndAlso dist < KinkThreshold Then
                    bIsKinkExist = True
                    Exit For
                End If
            Next

            Return bIsKinkExist

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Applies the same test as IsKinkExistInConnectionLine to a point list instead of a polyline.
    ''' </summary>
    Private Function IsKinkExistInConnectionPoints(ByVal VertexPoints As List(Of Point3d)) As Boolean
        Try
            Dim bIsKinkExist As Boolean = False


            For i As Integer = 0 To VertexPoints.Count - 1 - 1
                Dim point1 As Point3d = VertexPoints.Item(i)
                Dim point2 As Point3d = VertexPoints.Item(i + 1)
                Dim dist As Double = point1.DistanceTo(point2)

                If dist > 0 AndAlso dist < KinkThreshold Then
                    bIsKinkExist = True
                    Exit For
                End If
            Next

            Return bIsKinkExist

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Tests axis offsets rather than distance: a pair is kinked when its X or its Y differs by
    ''' more than 0 but less than KinkThreshold. Example: (0,0) and (10,0.2) with a threshold above
    ''' 0.2 is a kink even though the points are about 10 apart, because they are nearly but not
    ''' exactly level.
    ''' </summary>
    Private Function IsKinkExistBwTwoConnectionPoints(ByVal VertexPoints As List(Of Point3d)) As Boolean
        Try

            For i As Integer = 0 To VertexPoints.Count - 1 - 1
                Dim vt1 As Point3d = VertexPoints.Item(i)
                Dim vt2 As Point3d = VertexPoints.Item(i + 1)

                ' The Y test runs whenever the X offset is zero or at least the threshold, and the
                ' first kinked pair returns True at once; fewer than two points returns False.
                If (Math.Abs(vt1.X - vt2.X) > 0 And Math.Abs(vt1.X - vt2.X) < KinkThreshold) Then
                    Return True

                ElseIf (Math.Abs(vt1.Y - vt2.Y) > 0 And Math.Abs(vt1.Y - vt2.Y) < KinkThreshold) Then
                    Return True

                End If
            Next

            Return False
        Catch ex As Exception

        End Try
    End Function
#End Region
End Class
