' Repositions connection polylines whose ends are attached to symbols after those symbols are
' moved, rotated or flipped. UpdatedLinesConenctedToSymbols collects the affected symbols and
' walks every connection in one transaction. For each attached end it asks GetPortPosition for the
' port's location inside the symbol, carries that into drawing space (through GetSubPoint when the
' end sits on a child of a symbol stack) and hands it to UpdateConnectionToSymbol. The command
' name passed in steers the rotation or mirroring both helpers apply; it is matched
' case-insensitively against ROTATELEFT, ROTATERIGHT, FLIPHORIZONTAL and FLIPVERTICAL. The class
' fields objsymbolprop and ObjSettingsutility are created on first need and shared by these
' methods.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices


Imports System.Math

Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_InsertSymbol

Imports HyDraw_UnitConverter


Partial Public Class Connections


    ''' <summary>
    ''' Moves the attached ends of every connection touching the given symbols, then tidies each
    ''' polyline and resolves overlaps. SymbolsID is modified in place: children listed in the first
    ''' symbol's stack data are appended, so the caller sees them afterwards. ModiFiedConnections
    ''' collects every touched polyline and the lines selected with it, whether or not an end
    ''' actually changed; ConnectionToRegen is not referenced in this method. On any exception the
    ''' transaction is aborted and the exception swallowed, so no geometry change persists, but IDs
    ''' already added to ModiFiedConnections stay there.
    ''' </summary>
    Public Sub UpdatedLinesConenctedToSymbols(ByVal SymbolsID As ObjectIdCollection,
                                              Optional ByRef ModiFiedConnections As ObjectIdCollection = Nothing,
                                              Optional ByVal CommandName As String = "",
                                              Optional ByRef ConnectionToRegen As ObjectIdCollection = Nothing,
                                              Optional ByVal oConProp As ConnectionProperties = Nothing)

        ' Maps a polyline's ObjectId to a two-item collection: the symbol at the end that moved,
        ' then the anchor at the opposite end. Only the first entry per polyline is kept, so when
        ' both ends move the start side wins. It feeds the two overlap passes after the loop.
        Dim ModiFiedConnectionsPair As New Dictionary(Of ObjectId, ObjectIdCollection)

        If oConProp Is Nothing Then
            ' Built from the current document only when the caller supplied none; it is used later
            ' to refresh location text.
            oConProp = New ConnectionProperties(acDocument)
        End If

        If objsymbolprop Is Nothing Then
            ' Stored in the class field, so GetPortPosition reuses this same instance instead of
            ' building its own.
            objsymbolprop = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
        End If


        If ObjSettingsutility Is Nothing Then
            ObjSettingsutility = CUtility.ReadData(acDocument)
        End If

        ' The transaction runs against the host's working database, which is not taken from
        ' acDocument here.
        Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
            Try


                'get all the child symbol in the stack
                If Not SymbolsID Is Nothing Then
                    ' Only the first symbol is examined: its ASCII-string XData entries under the
                    ' "StackData" application are handles of child symbols, converted to IDs and
                    ' appended unless erased or already present. Other XData types are ignored,
                    ' and the children's own stack data, or that of later symbols, is not
                    ' expanded.
                    If SymbolsID.Count > 0 Then
                        Dim psid As ObjectId = SymbolsID(0)
                        If Not psid.IsErased Then
                            Dim BlkRef As BlockReference = acTrans.GetObject(SymbolsID(0), OpenMode.ForRead)
                            Dim RB As ResultBuffer = BlkRef.GetXDataForApplication("StackData")

                            If Not RB Is Nothing Then
                                Dim RBEnum As ResultBufferEnumerator = RB.GetEnumerator

                                While RBEnum.MoveNext
                                    Dim tv As TypedValue = RBEnum.Current
                                    If tv.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                        Dim childsid As ObjectId = PublicFunctions.GetObjectIDFromHandle(tv.Value)
                                        If Not childsid.IsErased Then
                                            If Not SymbolsID.Contains(childsid) Then
                                                SymbolsID.Add(childsid)
                                            End If
                                        End If
                                    End If
                                End While

                            End If

                        End If

                    End If
                End If

                ' display connections for selected symbols
                Dim ConnectionDictionary As Dictionary(Of ObjectId, Connection) = CopyDict()

                Dim IsValidSubSystemSymStack As Boolean = False


                For Each kvp As KeyValuePair(Of ObjectId, Connection) In ConnectionDictionary
                    If kvp.Key.IsErased Then
                        Continue For
                    End If

                    ' Reset for each connection and set when either end is resolved through a
                    ' stack child, which later suppresses the location-text update for that
                    ' polyline.
                    IsValidSubSystemSymStack = False


                    ' A connection is handled when any of its four end references (start or end
                    ' symbol, start or end child) is in the expanded set. Both ends are then
                    ' checked independently, so a line between two moved symbols gets both ends
                    ' updated in one pass.
                    If (SymbolsID.Contains(kvp.Value.StartConnectedToSymbolID) Or SymbolsID.Contains(kvp.Value.EndConnectedToSymbolID)) _
                    Or SymbolsID.Contains(kvp.Value.StartConnectedToChildID) Or SymbolsID.Contains(kvp.Value.EndConnectedToChildID) Then

                        ' Opened for write because UpdateConnectionToSymbol, RemoveColinearLines
                        ' and SmartCon edit it; it is downgraded and disposed at the end of the
                        ' iteration.
                        Dim con1 As Polyline = acTrans.GetObject(kvp.Value.ObjectId, OpenMode.ForWrite)

                        If SymbolsID.Contains(kvp.Value.StartConnectedToSymbolID) Or SymbolsID.Contains(kvp.Value.StartConnectedToChildID) Then

                            ' The stack path needs a non-null child and a parent that passes
                            ' IsValidSubSystem; VB's And evaluates both operands, so
                            ' IsValidSubSystem is called even when the child is null. If the child
                            ' matched but the parent fails the check, the else branch works from
                            ' the parent symbol directly.
                            If Not kvp.Value.StartConnectedToChildID = Nothing And PublicFunctions.IsValidSubSystem(kvp.Value.StartConnectedToSymbolID, acTrans) Then
                                Dim BlkRef2 As BlockReference = acTrans.GetObject(kvp.Value.StartConnectedToChildID, OpenMode.ForRead)
                                Dim BlkRefMother2 As BlockReference = acTrans.GetObject(kvp.Value.StartConnectedToSymbolID, OpenMode.ForRead)
                                IsValidSubSystemSymStack = True

                                ' Symbol data is refreshed on the parent, not the child, before
                                ' any port is read.
                                UpdateSymbolData(BlkRefMother2)

                                'lines connected to child symbols needs special calculation

                                Dim port2 As ObjectId = kvp.Value.StartConnectedToPortID
                                Dim en2 As BlockReference = acTrans.GetObject(port2, OpenMode.ForRead)

                                ' The port position comes back in the child's block coordinates,
                                ' adjusted for the command. The child's BlockTransform moves it
                                ' into the child reference's space, and GetSubPoint then applies
                                ' the parent's transform on top, so a child's port is placed
                                ' through both levels of the stack.
                                Dim GeomExtendPortPos As Point3d = GetPortPosition(port2, BlkRef2, CommandName, acTrans)

                                'transform with respect to the symbol it is attached to.
                                Dim res1 As Point3d = GeomExtendPortPos.TransformBy(BlkRef2.BlockTransform)

                                ''getting the insert pt of top level symbolblock table record.

                                Dim SymStkParentSyminsertLoc As Object = GetSubPoint(BlkRefMother2, res1, CommandName)
                                ' GetSubPoint is declared without a return type, so its Point3d
                                ' arrives boxed and is unboxed here, with the origin substituted
                                ' if it were Nothing.
                                Dim PortPointOnParent As Point3d = If(SymStkParentSyminsertLoc Is Nothing, New Point3d, DirectCast(SymStkParentSyminsertLoc, Point3d))

                                Dim port3 As ObjectId
                                port3 = Nothing

                                ' Chooses the opposite end's anchor: its symbol if it has one,
                                ' otherwise the connection it joins, otherwise a null ObjectId.
                                ' UpdateConnectionToSymbol receives it, and it is stored second in
                                ' the pair.
                                If kvp.Value.EndConnectedToSymbolID = Nothing Then
                                    If kvp.Value.EndConnectedToConnectionID <> Nothing Then
                                        port3 = kvp.Value.EndConnectedToConnectionID
                                    End If
                                Else
                                    port3 = kvp.Value.EndConnectedToSymbolID
                                End If

                                ' True targets the start vertex, and the parent reference rather
                                ' than the child is passed as the symbol; only a True result
                                ' records the pair.
                                If UpdateConnectionToSymbol(con1, PortPointOnParent, True, BlkRefMother2, port3, acTrans, objsymbolprop) Then

                                    Dim ModiFiedConnectionsIDsPair As New ObjectIdCollection
                                    ModiFiedConnectionsIDsPair.Add(kvp.Value.StartConnectedToSymbolID)
                                    ModiFiedConnectionsIDsPair.Add(port3)

                                    If Not ModiFiedConnectionsPair.ContainsKey(con1.ObjectId) Then
                                        ModiFiedConnectionsPair.Add(con1.ObjectId, ModiFiedConnectionsIDsPair)
                                    End If


                                End If

                                ' Runs whether or not the update reported a change; the ByRef
                                ' collection keeps accumulating the lines selected with each
                                ' polyline across all iterations.
                                SelectAllConnectionsForALine(acDocument, con1, ModiFiedConnections)

                                If Not ModiFiedConnections.Contains(con1.ObjectId) Then
                                    ModiFiedConnections.Add(con1.ObjectId)
                                End If


                                BlkRefMother2.Dispose()
                                BlkRef2.Dispose()
                                en2.Dispose()


                            Else
                                ' Plain symbol path: an erased symbol leaves this end unchanged,
                                ' but the polyline is still tidied further down.
                                If Not kvp.Value.StartConnectedToSymbolID.IsErased Then
                                    Dim BlkRef2 As BlockReference = acTrans.GetObject(kvp.Value.StartConnectedToSymbolID, OpenMode.ForRead)

                                    UpdateSymbolData(BlkRef2)

                                    Dim port2 As ObjectId = kvp.Value.StartConnectedToPortID

                                    ' One transform is enough here: the port position in block
                                    ' coordinates, then the symbol's own BlockTransform, with no
                                    ' bounding-box recentring as in GetSubPoint.
                                    Dim GeomExtendPortPos As Point3d = GetPortPosition(port2, BlkRef2, CommandName, acTrans)

                                    'transform with respect to the symbol it is attached to.
                                    Dim res1 As Point3d = GeomExtendPortPos.TransformBy(BlkRef2.BlockTransform)

                                    Dim port3 As ObjectId
                                    port3 = Nothing

                                    If kvp.Value.EndConnectedToSymbolID = Nothing Then
                                        If kvp.Value.EndConnectedToConnectionID <> Nothing Then
                                            port3 = kvp.Value.EndConnectedToConnectionID
                                        End If
                                    Else
                                        port3 = kvp.Value.EndConnectedToSymbolID
                                    End If

                                    ' The pair recorded on success is the start symbol followed by
                                    ' the far anchor chosen above.
                                    If UpdateConnectionToSymbol(con1, res1, True, BlkRef2, port3, acTrans, objsymbolprop) Then

                                        'populating dictionary which contains the list of ModifiedConnections along with symbol IDs they are attached to
                                        'this will be used by grip calulations and symbol stretching and moving
                                        Dim ModiFiedConnectionsIDsPair As New ObjectIdCollection
                                        ModiFiedConnectionsIDsPair.Add(kvp.Value.StartConnectedToSymbolID)
                                        ModiFiedConnectionsIDsPair.Add(port3)

                                        If Not ModiFiedConnectionsPair.ContainsKey(con1.ObjectId) Then
                                            ModiFiedConnectionsPair.Add(con1.ObjectId, ModiFiedConnectionsIDsPair)
                                        End If


                                    End If

                                    SelectAllConnectionsForALine(acDocument, con1, ModiFiedConnections)

                                    If Not ModiFiedConnections.Contains(con1.ObjectId) Then
                                        ModiFiedConnections.Add(con1.ObjectId)
                                    End If

                                    BlkRef2.Dispose()

                                End If
                            End If

                        End If

                        ' Same logic for the end vertex: the far anchor is now taken from the
                        ' start side, and the update is called with False.
                        If SymbolsID.Contains(kvp.Value.EndConnectedToSymbolID) Or SymbolsID.Contains(kvp.Value.EndConnectedToChildID) Then

                            If Not kvp.Value.EndConnectedToChildID = Nothing And PublicFunctions.IsValidSubSystem(kvp.Value.EndConnectedToSymbolID, acTrans) Then
                                Dim BlkRef2 As BlockReference = acTrans.GetObject(kvp.Value.EndConnectedToChildID, OpenMode.ForRead)
                                Dim BlkRefMother2 As BlockReference = acTrans.GetObject(kvp.Value.EndConnectedToSymbolID, OpenMode.ForRead)
                                IsValidSubSystemSymStack = True

                                UpdateSymbolData(BlkRefMother2)

                                'lines connected to child symbols needs special calculation
                                Dim port2 As ObjectId = kvp.Value.EndConnectedToPortID
                                Dim en2 As BlockReference = acTrans.GetObject(port2, OpenMode.ForRead)

                                Dim GeomExtendPortPos As Point3d = GetPortPosition(port2, BlkRef2, CommandName, acTrans)

                                'transform with respect to the symbol it is attached to.
                                Dim res1 As Point3d = GeomExtendPortPos.TransformBy(BlkRef2.BlockTransform)

                                ''getting the insert pt of top level symbolblock table record.

                                Dim SymStkParentSyminsertLoc As Object = GetSubPoint(BlkRefMother2, res1, CommandName)
                                Dim PortPointOnParent As Point3d = If(SymStkParentSyminsertLoc Is Nothing, New Point3d, DirectCast(SymStkParentSyminsertLoc, Point3d))

                                Dim port3 As ObjectId
                                port3 = Nothing

                                If kvp.Value.StartConnectedToSymbolID = Nothing Then
                                    If kvp.Value.StartConnectedToConnectionID <> Nothing Then
                                        port3 = kvp.Value.StartConnectedToConnectionID
                                    End If
                                Else
                                    port3 = kvp.Value.StartConnectedToSymbolID
                                End If

                                ' False targets the end vertex; if the start side already recorded
                                ' a pair for this polyline, this one is dropped by the ContainsKey
                                ' check.
                                If UpdateConnectionToSymbol(con1, PortPointOnParent, False, BlkRefMother2, port3, acTrans, objsymbolprop) Then

                                    'populating dictionary which contains the list of ModifiedConnections along with symbol IDs they are attached to
                                    'this will be used by grip calulations and symbol stretching and moving
                                    Dim ModiFiedConnectionsIDsPair As New ObjectIdCollection
                                    ModiFiedConnectionsIDsPair.Add(kvp.Value.EndConnectedToSymbolID)
                                    ModiFiedConnectionsIDsPair.Add(port3)

                                    If Not ModiFiedConnectionsPair.ContainsKey(con1.ObjectId) Then
                                        ModiFiedConnectionsPair.Add(con1.ObjectId, ModiFiedConnectionsIDsPair)
                                    End If

                                End If

                                SelectAllConnectionsForALine(acDocument, con1, ModiFiedConnections)

                                If Not ModiFiedConnections.Contains(con1.ObjectId) Then
                                    ModiFiedConnections.Add(con1.ObjectId)
                                End If

                                BlkRefMother2.Dispose()
                                BlkRef2.Dispose()
                                en2.Dispose()

                            Else
                                ' As on the start side, an erased end symbol skips the update, but
                                ' the polyline still goes through cleanup and location text.
                                If Not kvp.Value.EndConnectedToSymbolID.IsErased Then
                                    Dim BlkRef2 As BlockReference = acTrans.GetObject(kvp.Value.EndConnectedToSymbolID, OpenMode.ForRead)

                                    UpdateSymbolData(BlkRef2)

                                    Dim port2 As ObjectId = kvp.Value.EndConnectedToPortID

                                    Dim GeomExtendPortPos As Point3d = GetPortPosition(port2, BlkRef2, CommandName, acTrans)

                                    'transform with respect to the symbol it is attached to.
                                    Dim res1 As Point3d = GeomExtendPortPos.TransformBy(BlkRef2.BlockTransform)

                                    Dim port3 As ObjectId
                                    port3 = Nothing
                                    If kvp.Value.StartConnectedToSymbolID = Nothing Then
                                        If kvp.Value.StartConnectedToConnectionID <> Nothing Then
                                            port3 = kvp.Value.StartConnectedToConnectionID
                                        End If
                                    Else
                                        port3 = kvp.Value.StartConnectedToSymbolID
                                    End If

                                    If UpdateConnectionToSymbol(con1, res1, False, BlkRef2, port3, acTrans, objsymbolprop) Then

                                        'populating dictionary which contains the list of ModifiedConnections along with symbol IDs they are attached to
                                        'this will be used by grip calulations and symbol stretching and moving
                                        Dim ModiFiedConnectionsIDsPair As New ObjectIdCollection
                                        ModiFiedConnectionsIDsPair.Add(kvp.Value.EndConnectedToSymbolID)
                                        ModiFiedConnectionsIDsPair.Add(port3)

                                        If Not ModiFiedConnectionsPair.ContainsKey(con1.ObjectId) Then
                                            ModiFiedConnectionsPair.Add(con1.ObjectId, ModiFiedConnectionsIDsPair)
                                        End If

                                    End If

                                    SelectAllConnectionsForALine(acDocument, con1, ModiFiedConnections)

                                    If Not ModiFiedConnections.Contains(con1.ObjectId) Then
                                        ModiFiedConnections.Add(con1.ObjectId)
                                    End If

                                    BlkRef2.Dispose()

                                End If
                            End If

                        End If

                        ' Runs only after both ends have been placed, so the cleanup sees the
                        ' final positions of both ends.
                        PublicFunctions.RemoveColinearLines(con1)
                        PublicFunctions.SmartCon(con1)

                        ' Location text is refreshed only when neither end went through a symbol
                        ' stack. Matrix3d is a structure, so assigning Nothing gives its default
                        ' value before it is passed by reference.
                        If Not IsValidSubSystemSymStack Then
                            'update the attached symbol location property for the symbol attached to the polyline

                            Dim NewTransformationMatrix As Matrix3d
                            NewTransformationMatrix = Nothing
                            If Not con1.BlockId.IsErased Then
                                ''updating location info, while mirroring of nested symbols
                                oConProp.UpdateLocationDisplayText(con1, acTrans, NewTransformationMatrix, True, True, ObjSettingsutility)

                            End If
                        End If

                        ' Read mode is restored before the wrapper is disposed; the edits stay
                        ' pending in the transaction until Commit.
                        If con1.IsWriteEnabled Then
                            con1.DowngradeOpen()
                        End If

                        con1.Dispose()

                    End If

                Next kvp

                'removing duplicate entry for overlapping ownedport
                CheckIfConnectionOverlap(ModiFiedConnectionsPair, acTrans)

                ' Both overlap passes read the pair dictionary, so they only see polylines whose
                ' UpdateConnectionToSymbol call returned True.
                RemoveOverlappingWithSymbolPort(ModiFiedConnectionsPair, acTrans)

                ' Reached only when every connection and both overlap passes finish without an
                ' exception; a failure anywhere discards all edits together.
                acTrans.Commit()

            Catch ex As System.Exception
                ' The exception is neither rethrown nor logged, so the caller cannot tell a
                ' rolled-back update from a successful one.
                acTrans.Abort()
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Returns the model-space block ID when the current layout is named "Model", otherwise the
    ''' paper-space block of the same database, which is taken from the current layout's ObjectId.
    ''' </summary>
    Private Function GetModelSpaceID() As ObjectId

        Dim acLayoutMgr As LayoutManager
        Dim acLayoutID As ObjectId
        acLayoutMgr = LayoutManager.Current
        acLayoutID = acLayoutMgr.GetLayoutId(acLayoutMgr.CurrentLayout)

        If acLayoutMgr.CurrentLayout = "Model" Then
            Return SymbolUtilityServices.GetBlockModelSpaceId(acLayoutID.Database)
        Else
            Return SymbolUtilityServices.GetBlockPaperSpaceId(acLayoutID.Database)
        End If

    End Function

    ''' <summary>
    ''' For a rotate or flip command, transforms the point by where the block reference would sit
    ''' after that operation about its own bounding-box centre; for any other command, by the
    ''' current BlockTransform.
    ''' </summary>
    Private Function GetSubPoint(ByVal Blkref As BlockReference, ByVal PortLoc1 As Point3d, ByVal CommandName As String)

        Dim IsRotated As Boolean = False
        Dim RotationAng As Double
        Dim MoveMatrix As Matrix3d = Matrix3d.Identity
        If CommandName.ToUpperInvariant.Equals("ROTATELEFT") Then
            IsRotated = True
            ' 90 degrees in radians (PI/2); a positive angle turns counterclockwise about the Z
            ' axis through the world origin.
            RotationAng = 90 * PI / 180
            MoveMatrix = Matrix3d.Rotation(RotationAng, New Vector3d(0, 0, 1), New Point3d(0, 0, 0))
        ElseIf CommandName.ToUpperInvariant.Equals("ROTATERIGHT") Then
            IsRotated = True
            RotationAng = -90 * PI / 180
            MoveMatrix = Matrix3d.Rotation(RotationAng, New Vector3d(0, 0, 1), New Point3d(0, 0, 0))
        ElseIf CommandName.ToUpperInvariant.Equals("FLIPHORIZONTAL") Then
            IsRotated = True
            ' Mirroring about the Y axis negates X; the FLIPVERTICAL branch mirrors about the X
            ' axis and negates Y.
            MoveMatrix = Matrix3d.Mirroring(New Line3d(New Point3d, New Point3d(0, 1, 0)))

        ElseIf CommandName.ToUpperInvariant.Equals("FLIPVERTICAL") Then
            IsRotated = True
            MoveMatrix = Matrix3d.Mirroring(New Line3d(New Point3d, New Point3d(1, 0, 0)))
        End If

        ' Also true for both flips; it only means a command transform applies.
        If IsRotated Then

            Dim maxextentsblkRef As Point3d = Blkref.GeometryExtentsBestFit.MaxPoint
            Dim minextentsblkRef As Point3d = Blkref.GeometryExtentsBestFit.MinPoint

            Dim midptblkRef As Point3d = New Point3d(minextentsblkRef.X + (maxextentsblkRef.X - minextentsblkRef.X) / 2,
                                              minextentsblkRef.Y + (maxextentsblkRef.Y - minextentsblkRef.Y) / 2, 0)

            ' The transformed copy is turned or mirrored about the world origin, so it ends up
            ' away from the symbol's real location.
            Dim BlkRefRotated As BlockReference = Blkref.GetTransformedCopy(MoveMatrix)

            maxextentsblkRef = BlkRefRotated.GeometryExtentsBestFit.MaxPoint
            minextentsblkRef = BlkRefRotated.GeometryExtentsBestFit.MinPoint

            Dim midptBlkRefRotated As Point3d = New Point3d(minextentsblkRef.X + (maxextentsblkRef.X - minextentsblkRef.X) / 2,
                                              minextentsblkRef.Y + (maxextentsblkRef.Y - minextentsblkRef.Y) / 2, 0)

            ' Shifts the copy back until its bounding-box centre matches the original's. For
            ' extents (0,0)-(4,2) the centre is (2,1); after ROTATELEFT they become (-2,0)-(0,4)
            ' with centre (-1,2), so the displacement is (3,-1) and the net effect is a 90-degree
            ' turn about (2,1). Z of both centres is forced to 0.
            BlkRefRotated.TransformBy(Matrix3d.Displacement(midptBlkRefRotated.GetVectorTo(midptblkRef)))

            ' The temporary copy is disposed after use; the original reference is never
            ' transformed.
            Dim SubPoint As Point3d = PortLoc1.TransformBy(BlkRefRotated.BlockTransform)
            BlkRefRotated.Dispose()
            Return SubPoint

        Else


            ' Without a rotate or flip command the current placement is used as it is.
            Return PortLoc1.TransformBy(Blkref.BlockTransform)
        End If

    End Function

    ''' <summary>
    ''' Returns a port's position in the symbol's block coordinates, adjusted for a pending rotate
    ''' or flip. The stored Position comes back unchanged for insert-type symbols, for ports that
    ''' are entities of the symbol's own block definition, and for unrecognised command names, where
    ''' an identity matrix is applied to a copy.
    ''' </summary>
    Private Function GetPortPosition(ByVal PortID As ObjectId, ByVal BlkRef As BlockReference, ByVal CommandName As String, ByVal acTrans As Transaction) As Point3d

        Dim BlockTableRecord As BlockTableRecord = acTrans.GetObject(BlkRef.BlockTableRecord, OpenMode.ForRead)

        Dim port As BlockReference = acTrans.GetObject(PortID, OpenMode.ForRead)

        If objsymbolprop Is Nothing Then
            objsymbolprop = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
        End If

        Dim CompDwgAttChoice As String = objsymbolprop.GetComponentTypeGroup(BlkRef)

        ' Any component type group containing "Insert", including "SlipinCartridgeInsert", skips
        ' all command transforms.
        If CompDwgAttChoice = "SlipinCartridgeInsert" Or CompDwgAttChoice.Contains("Insert") Then
            Return port.Position
        End If

        ' Linear scan of the block definition's entities: a port found there is returned as
        ' stored, without the command transform.
        For Each portid1 As ObjectId In BlockTableRecord
            If portid1 = PortID Then
                Return port.Position
            End If
        Next

        Dim RotationAng As Double
        Dim MoveMatrix As Matrix3d = Matrix3d.Identity

        ' Unlike GetSubPoint, the rotation here is about the world origin with no recentring: a
        ' port at (3,0,0) becomes (0,3,0) for ROTATELEFT and (0,-3,0) for ROTATERIGHT.
        If CommandName.ToUpperInvariant.Equals("ROTATELEFT") Then
            RotationAng = 90 * PI / 180
            MoveMatrix = Matrix3d.Rotation(RotationAng, New Vector3d(0, 0, 1), New Point3d(0, 0, 0))
        ElseIf CommandName.ToUpperInvariant.Equals("ROTATERIGHT") Then
            RotationAng = -90 * PI / 180
            MoveMatrix = Matrix3d.Rotation(RotationAng, New Vector3d(0, 0, 1), New Point3d(0, 0, 0))
        ElseIf CommandName.ToUpperInvariant.Equals("FLIPHORIZONTAL") Then
            ' Flips bypass the matrix and use TranslatePortPosAfterMirror, which also sets Z to 0.
            Return TranslatePortPosAfterMirror(True, port.Position)
        ElseIf CommandName.ToUpperInvariant.Equals("FLIPVERTICAL") Then
            Return TranslatePortPosAfterMirror(False, port.Position)
        End If

        ' The position is read from a transformed copy, so the port reference itself is not moved;
        ' the copy is disposed before returning.
        Dim PortRot As BlockReference = port.GetTransformedCopy(MoveMatrix)
        Dim PortRotPos As Point3d = PortRot.Position
        PortRot.Dispose()
        Return PortRotPos
    End Function

    ''' <summary>
    ''' Mirrors a point across the Y axis for a horizontal flip or across the X axis for a vertical
    ''' one, using explicit distance-to-axis arithmetic instead of a matrix, and always returns Z as
    ''' 0.
    ''' </summary>
    Private Function TranslatePortPosAfterMirror(ByVal FlipHorizontal As Boolean, ByVal insertpt As Point3d) As Point3d
        Dim AxisPoint As Point3d

        If FlipHorizontal Then
            AxisPoint = New Point3d(0, 1, 0)
            If insertpt.X < AxisPoint.X Then
                ' With the mirror line at X = 0, both branches give the negated X. A port at (-3,
                ' 2, 5) gives distToAxis = 3 and returns (3, 2, 0), and Z is always set to 0.
                Dim distToAxis As Double = Abs(Abs(AxisPoint.X) - Abs(insertpt.X))
                Dim mirroredPoint As Point3d = New Point3d(AxisPoint.X + distToAxis, insertpt.Y, 0)
                Return mirroredPoint
            Else

                Dim distToAxis As Double = Abs(Abs(insertpt.X) - Abs(AxisPoint.X))
                Dim mirroredPoint As Point3d = New Point3d(AxisPoint.X - distToAxis, insertpt.Y, 0)
                Return mirroredPoint
            End If
        Else
            ' With the axis at Y = 0, both branches negate Y: (2, 4, 1) gives distToAxis 4 and
            ' returns (2, -4, 0), while (2, -4, 1) takes the else branch and returns (2, 4, 0).
            AxisPoint = New Point3d(1, 0, 0)

            If insertpt.Y > AxisPoint.Y Then
                Dim distToAxis As Double = Abs(Abs(insertpt.Y) - Abs(AxisPoint.Y))
                Dim mirroredPoint As Point3d = New Point3d(insertpt.X, AxisPoint.Y - distToAxis, 0)
                Return mirroredPoint
            Else
                Dim distToAxis As Double = Abs(Abs(AxisPoint.Y) - Abs(insertpt.Y))
                Dim mirroredPoint As Point3d = New Point3d(insertpt.X, AxisPoint.Y + distToAxis, 0)
                Return mirroredPoint
            End If

        End If
    End Function
End Class
