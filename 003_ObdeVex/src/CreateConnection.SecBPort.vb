' Adds a second port block into a symbol's block definition, works out which side of a port its
' label sits on, erases terminator blocks near a point, and reads and orders a stack of symbols.
' InsertSecBPortToSymbol imports or reuses the "Port" block, appends a reference to the symbol's
' definition and fills its PORT_NAME attribute. The text comes from the class fields
' FirstPortName, FirstPortOtherName and FirstPortDisplay, and the placement from ExtensionLength
' and a TOP/BOTTOM/LEFT/RIGHT word. FirstBportAttributPosition returns that kind of word.
' IsStackedSymbols collects symbol ids from "StackData" XData and hands them to
' SortStackedSymAccToPos, which reorders them and sets the class fields StackMaxPoint and
' StackMinPoint.
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Math
Imports System.Collections.Generic
Imports System.Linq
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD2024_Utility.CUtility
Imports PluginLocalization.Localization
Imports Autodesk.AutoCAD.Windows
Imports HyDrawCAD_InsertSymbol.clsInsertSymbol

Partial Public Class CreateConnection

    ''' <summary>
    ''' Puts a "Port" block reference inside the definition of the block referenced by SymbolObjID,
    ''' so every reference of that definition shows it. It then labels the port and tags the label
    ''' with "DualPortName" XData. Nothing happens if SymbolObjID is null or Port.dwg is not in the
    ''' symbol library.
    ''' </summary>
    Private Sub InsertSecBPortToSymbol(SymbolObjID As ObjectId, acDoc As Document, InsertionPoint As Point3d, PortPos As String, FirstBPortPos As Point3d, FirstBportAttributPos As String)

        If Not SymbolObjID.IsNull Then

            Dim strMiscBlkName As String = "Port"

            ' The utility object is created on first use and kept in the shared field, because
            ' only it supplies the library root.
            If objutility Is Nothing Then
                objutility = New HyDrawCAD2024_Utility.CUtility()
            End If
            ' A missing Port.dwg ends the method silently, before any transaction or lock exists.
            Dim strPath As String = objutility.SymbolLibraryPath & "\Miscellaneous Symbols\dwg\Port.dwg"
            If Not IO.File.Exists(strPath) Then
                Exit Sub
            End If

            Dim UpdatedInsertionPnt As Point3d = InsertionPoint

            With acDoc
                ' The transaction starts before the lock. Both are released in the Finally block,
                ' so a failure still unlocks the document.
                Dim acTrans As Transaction = .Database.TransactionManager.StartTransaction
                Dim acDocLock As DocumentLock = acDoc.LockDocument()

                Try
                    'Get the block table from the drawing
                    Dim hBlockTable As BlockTable = acTrans.GetObject(.Database.BlockTableId, OpenMode.ForRead)

                    'Get the block table record (Model space) from the block table
                    Dim hBlockTableRec As BlockTableRecord = acTrans.GetObject(hBlockTable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                    Dim hBlockId As ObjectId
                    Dim acBlkTblRec1 As BlockTableRecord

                    ' An existing "Port" definition is reused, so the file is imported only once
                    ' per drawing.
                    If hBlockTable.Has(strMiscBlkName) Then
                        'Get the block table record (Block Symbol) from the block table
                        acBlkTblRec1 = acTrans.GetObject(hBlockTable(strMiscBlkName), OpenMode.ForRead)

                        hBlockId = acBlkTblRec1.Id
                    Else
                        ' Insert Block File into Drawing 
                        Dim acDb1 As Database = New Database(False, True)
                        acDb1.ReadDwgFile(strPath, FileShare.Read, True, "")
                        hBlockId = acDoc.Database.Insert(String.Empty, acDb1, True)
                        acDb1.Dispose()

                        ' The record is renamed "Port" so the Has check above finds it on later
                        ' calls.
                        acBlkTblRec1 = acTrans.GetObject(hBlockId, OpenMode.ForWrite)
                        acBlkTblRec1.Name = strMiscBlkName

                    End If

                    ' The port goes into the symbol's definition rather than model space, so its
                    ' position must be expressed in the definition's coordinates.
                    Dim pBlkRef As BlockReference = acTrans.GetObject(SymbolObjID, OpenMode.ForRead)

                    Dim pBlkDef As BlockTableRecord = acTrans.GetObject(pBlkRef.BlockTableRecord, OpenMode.ForRead)


                    ' Symbol rotation angle
                    Dim SymRotAngle As Double = pBlkRef.Rotation

                    ' The definition must be writable for AppendEntity. The world insertion point
                    ' is mapped through the inverse block transform, so the port lands at
                    ' InsertionPoint once the reference's position, rotation and scale are
                    ' reapplied.
                    pBlkDef.UpgradeOpen()


                    'Transform insertion point from WCS to BCS
                    UpdatedInsertionPnt = UpdatedInsertionPnt.TransformBy(pBlkRef.BlockTransform.Inverse)

                    'Create the block reference & set its properties
                    Dim hBlockRefObj As New BlockReference(UpdatedInsertionPnt, hBlockId)

                    pBlkDef.AppendEntity(hBlockRefObj)
                    ' A new entity must be appended to its owner and then registered with the
                    ' transaction, or it is not saved on commit.
                    acTrans.AddNewlyCreatedDBObject(hBlockRefObj, True)


                    Dim OriginalPortNameAttRef As AttributeReference = Nothing
                    Dim OriginalPortLine As Line = Nothing
                    ' Each attribute definition in the Port block becomes an attribute reference
                    ' on the new port reference. Only PORT_NAME is given text, placement and
                    ' XData. Any other attribute keeps what SetAttributeFromBlock copied.
                    For Each objID As ObjectId In acBlkTblRec1
                        Dim acEnt As Entity = acTrans.GetObject(objID, OpenMode.ForRead)

                        If TypeOf acEnt Is AttributeDefinition Then
                            acEnt.UpgradeOpen()
                            Dim objAttriDef As AttributeDefinition = DirectCast(acEnt, AttributeDefinition)

                            'Create a new AttributeReference 
                            Dim ObjAttrRef As New AttributeReference

                            'Set the attribute reference from AttributeDefinition
                            ObjAttrRef.SetAttributeFromBlock(objAttriDef, hBlockRefObj.BlockTransform)

                            'Append the attributes to this block reference
                            Dim acAttRefId As ObjectId = hBlockRefObj.AttributeCollection.AppendAttribute(ObjAttrRef)
                            'Adding Attribute Reference to transaction manager
                            acTrans.AddNewlyCreatedDBObject(ObjAttrRef, True)

                            ' FirstPortDisplay picks the label format. With name "b" and other
                            ' name "out", 0 gives "B", 1 gives "OUT" and 2 gives "b(out)" with
                            ' case unchanged. Any other value leaves the definition's default
                            ' text.
                            Dim portNameDisplay As Double = FirstPortDisplay
                            Dim FromPortName As String = FirstPortName
                            Dim FromPorttrueOtherName As String = FirstPortOtherName

                            If ObjAttrRef.Tag.ToUpperInvariant = "PORT_NAME" Then

                                If portNameDisplay = 2 Then
                                    TryCast(ObjAttrRef, DBText).TextString = FromPortName + "(" + FromPorttrueOtherName + ")"
                                ElseIf portNameDisplay = 0 Then
                                    TryCast(ObjAttrRef, DBText).TextString = FromPortName.ToUpperInvariant
                                ElseIf portNameDisplay = 1 Then
                                    TryCast(ObjAttrRef, DBText).TextString = FromPorttrueOtherName.ToUpperInvariant
                                End If

                                ' The label goes 2 units off the insertion point on both axes, in
                                ' block coordinates. PortPos fixes the axis pair,
                                ' FirstBportAttributPos picks one sign, and a non-zero
                                ' ExtensionLength flips the other. Example: "LEFT" and "TOP" give
                                ' (X-2, Y+2) with no extension and (X+2, Y+2) with one. LEFT is
                                ' tested first, so a PortPos such as "TOPLEFT" takes this branch.
                                ' A position word that matches no case keeps the alignment point
                                ' copied from the definition.
                                If PortPos.Contains("LEFT") Then
                                    If FirstBportAttributPos = "TOP" Then
                                        If ExtensionLength = 0 Then
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X - 2, UpdatedInsertionPnt.Y + 2, 0)
                                        Else
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X + 2, UpdatedInsertionPnt.Y + 2, 0)
                                        End If
                                    ElseIf FirstBportAttributPos = "BOTTOM" Then
                                        If ExtensionLength = 0 Then
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X - 2, UpdatedInsertionPnt.Y - 2, 0)
                                        Else
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X + 2, UpdatedInsertionPnt.Y - 2, 0)
                                        End If
                                    End If
                                ElseIf PortPos.Contains("RIGHT") Then
                                    ' RIGHT mirrors LEFT on X. With no extension the label sits
                                    ' outward at X+2, and with one it moves to X-2.
                                    If FirstBportAttributPos = "TOP" Then
                                        If ExtensionLength = 0 Then
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X + 2, UpdatedInsertionPnt.Y + 2, 0)
                                        Else
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X - 2, UpdatedInsertionPnt.Y + 2, 0)

                                        End If
                                    ElseIf FirstBportAttributPos = "BOTTOM" Then
                                        If ExtensionLength = 0 Then
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X + 2, UpdatedInsertionPnt.Y - 2, 0)
                                        Else
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X - 2, UpdatedInsertionPnt.Y - 2, 0)
                                        End If
                                    End If
                                ElseIf PortPos.Contains("TOP") Then
                                    ' For TOP ports, FirstBportAttributPos RIGHT or LEFT fixes the
                                    ' X sign. The extension flips Y from +2 to -2.
                                    If FirstBportAttributPos = "RIGHT" Then
                                        If ExtensionLength = 0 Then
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X + 2, UpdatedInsertionPnt.Y + 2, 0)
                                        Else
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X + 2, UpdatedInsertionPnt.Y - 2, 0)
                                        End If
                                    ElseIf FirstBportAttributPos = "LEFT" Then
                                        If ExtensionLength = 0 Then
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X - 2, UpdatedInsertionPnt.Y + 2, 0)
                                        Else
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X - 2, UpdatedInsertionPnt.Y - 2, 0)
                                        End If
                                    End If
                                ElseIf PortPos.Contains("BOTTOM") Then
                                    ' BOTTOM is TOP with the Y signs reversed: -2 without an
                                    ' extension, +2 with one.
                                    If FirstBportAttributPos = "RIGHT" Then
                                        If ExtensionLength = 0 Then
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X + 2, UpdatedInsertionPnt.Y - 2, 0)
                                        Else
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X + 2, UpdatedInsertionPnt.Y + 2, 0)
                                        End If

                                    ElseIf FirstBportAttributPos = "LEFT" Then
                                        If ExtensionLength = 0 Then
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X - 2, UpdatedInsertionPnt.Y - 2, 0)
                                        Else
                                            TryCast(ObjAttrRef, DBText).AlignmentPoint = New Point3d(UpdatedInsertionPnt.X - 2, UpdatedInsertionPnt.Y + 2, 0)
                                        End If
                                    End If
                                End If

                                ' Non-default justification places text from its alignment point,
                                ' so the position must be recomputed against the database after
                                ' the alignment point changes.
                                TryCast(ObjAttrRef, DBText).AdjustAlignment(ObjAttrRef.Database)

                                ' The symbol reference rotates everything in its definition by
                                ' SymRotAngle. Subtracting it here offsets that rotation for the
                                ' label.
                                TryCast(ObjAttrRef, DBText).Rotation -= SymRotAngle
                                OriginalPortNameAttRef = ObjAttrRef

                                ' The XData layout is: application name, port name, other name,
                                ' then the display mode as a real.
                                Dim acResBuf As New ResultBuffer()
                                acResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DualPortName"))
                                acResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, FromPortName))
                                acResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, FromPorttrueOtherName))
                                acResBuf.Add(New TypedValue(DxfCode.ExtendedDataReal, portNameDisplay))

                                ' An application name must be registered in the RegAppTable before
                                ' XData using it is assigned to an object, so it is added once per
                                ' drawing.
                                Dim acRegAppTable As RegAppTable = acDoc.Database.RegAppTableId.GetObject(OpenMode.ForWrite)
                                If acRegAppTable.Has(acResBuf.AsArray(0).Value) = False Then
                                    Dim acRegAppTableRecord As New RegAppTableRecord()
                                    acRegAppTableRecord.Name = acResBuf.AsArray(0).Value
                                    acRegAppTable.Add(acRegAppTableRecord)
                                    acTrans.AddNewlyCreatedDBObject(acRegAppTableRecord, True)
                                End If

                                ObjAttrRef.XData = acResBuf
                            End If

                        End If
                        acEnt.Dispose()
                    Next

                    ' Commit the changes
                    If Not pBlkRef.IsWriteEnabled Then
                        pBlkRef.UpgradeOpen()
                    End If
                    ' The port was added to the definition, not the reference, so the reference is
                    ' flagged as modified to make it redraw with the new content.
                    pBlkRef.RecordGraphicsModified(True)
                    pBlkRef.DowngradeOpen()

                    ' Any exception aborts the transaction and is swallowed, so the caller gets no
                    ' sign of failure.
                    acTrans.Commit()
                Catch ex As System.Exception
                    acTrans.Abort()
                Finally
                    ' The lock is released before the transaction is disposed.
                    acDocLock.Dispose()
                    acTrans.Dispose()
                End Try
            End With
        Else

        End If

    End Sub

    ''' <summary>
    ''' Finds the first nested block reference in the symbol's definition whose PORT_NAME attribute
    ''' reads exactly "B" and compares its label centre with FirstBPortPos. LEFT/RIGHT ports get TOP
    ''' or BOTTOM; TOP/BOTTOM ports get LEFT or RIGHT. The result is empty if no such port exists,
    ''' if the X values are equal, or if SecBPortPortPos holds none of the four words.
    ''' </summary>
    Private Function FirstBportAttributPosition(acTrans As Transaction, symbolblkRef As BlockReference, FirstBPortPos As Point3d, SecBPortPortPos As String) As String


        Dim AttributPos As String = String.Empty

        Dim acBlkTblRec As BlockTableRecord
        acBlkTblRec = acTrans.GetObject(symbolblkRef.BlockTableRecord, OpenMode.ForRead)

        Dim SecBPortPos As Point3d = Nothing

        For Each BlkId As ObjectId In acBlkTblRec

            Dim acEnt As DBObject = acTrans.GetObject(BlkId, OpenMode.ForRead)

            If TypeOf acEnt Is BlockReference Then

                Dim BlkRef As BlockReference = DirectCast(acEnt, BlockReference)

                Dim attColl As AttributeCollection = BlkRef.AttributeCollection

                ' Attributes are checked on each nested reference in turn. The search stops at the
                ' first "B" port that produces an answer.
                For j As Integer = 0 To attColl.Count - 1

                    Dim attRefBlk As AttributeReference = acTrans.GetObject(attColl(j), OpenMode.ForRead)

                    If attRefBlk.Tag.ToUpperInvariant = "PORT_NAME" Then

                        Dim portName As String = String.Empty
                        Dim PortOtherName As String = String.Empty

                        ' GetPortNameOfShape fills portName and PortOtherName through ByRef
                        ' parameters.
                        Dim portNameDisplay As Double = PublicFunctions.GetPortNameOfShape(acTrans, attRefBlk, portName, PortOtherName)

                        ' The comparison is exact and case-sensitive, so "b" does not match.
                        If portName.Equals("B") Then
                            SecBPortPos = (attRefBlk.Position).TransformBy(symbolblkRef.BlockTransform)

                            Dim attMaxPoint As Point3d = attRefBlk.GeometricExtents.MaxPoint
                            Dim attMinPoint As Point3d = attRefBlk.GeometricExtents.MinPoint

                            ' The centre of the text extents is used instead of the insertion
                            ' position, so justification does not shift the comparison. Extents
                            ' (10,4)-(16,6) give (13,5).
                            Dim TxtPos As New Point3d((attMinPoint.X + attMaxPoint.X) / 2, (attMinPoint.Y + attMaxPoint.Y) / 2, 0)
                            ' The extents are in definition coordinates, so the symbol reference's
                            ' transform maps the centre into the same space as the symbol's
                            ' placement.
                            Dim pnt As Point3d = TxtPos.TransformBy(symbolblkRef.BlockTransform)

                            ' Example: with a label centre Y of 5 and FirstBPortPos.Y of 3 the
                            ' result is TOP. An equal Y falls to BOTTOM.
                            If SecBPortPortPos.Contains("LEFT") Or SecBPortPortPos.Contains("RIGHT") Then
                                If pnt.Y > FirstBPortPos.Y Then
                                    AttributPos = "TOP"
                                Else
                                    AttributPos = "BOTTOM"
                                End If
                                Return AttributPos
                            ElseIf SecBPortPortPos.Contains("TOP") Or SecBPortPortPos.Contains("BOTTOM") Then
                                ' Equal X values match neither branch, so an empty string is
                                ' returned.
                                If FirstBPortPos.X > pnt.X Then
                                    AttributPos = "LEFT"
                                ElseIf FirstBPortPos.X < pnt.X Then
                                    AttributPos = "RIGHT"
                                End If
                                Return AttributPos
                            End If

                        End If
                    End If
                Next

            End If
        Next

        ' Reached only when no nested reference carries a "B" PORT_NAME attribute.
        Return AttributPos

    End Function

    ''' <summary>
    ''' Erases every block reference carrying "HyDrawTerminator" XData that the selection window
    ''' around point finds. The return value is set to True at the start and never changed.
    ''' </summary>
    Private Function DeleteTerminatorIfConnected(point As Point3d) As Boolean

        DeleteTerminatorIfConnected = True

        ' The window spans 2/Consta each way. With Consta 1 and point (10,10), the corners are
        ' (8,12) and (12,8). A crossing window also catches entities that only touch it.
        Dim StartPosition1 As New Point3d(point.X - 2 / Consta, point.Y + 2 / Consta, 0)
        Dim EndPosition1 As New Point3d(point.X + 2 / Consta, point.Y - 2 / Consta, 0)

        Dim selRes As PromptSelectionResult = acDocument.Editor.SelectCrossingWindow(StartPosition1, EndPosition1)

        If selRes.Status = PromptStatus.OK Then

            Dim selectionSet As SelectionSet = selRes.Value
            Dim selectedObjIds As ObjectId() = selectionSet.GetObjectIds

            If selectedObjIds.Length > 0 Then
                With acDocument.Database
                    Dim acTrans As Transaction = .TransactionManager.StartTransaction

                    Try
                        For Each selectedObjId As ObjectId In selectedObjIds

                            'Open the selected Entity for read
                            Dim objEnt As Entity = acTrans.GetObject(selectedObjId, OpenMode.ForRead)

                            If TypeOf objEnt Is BlockReference Then

                                Dim BlockReferance As BlockReference = DirectCast(objEnt, BlockReference)

                                ' References with no XData at all are skipped before asking for
                                ' the terminator application's data.
                                If Not BlockReferance.XData Is Nothing Then
                                    Dim acResBuf As ResultBuffer = BlockReferance.GetXDataForApplication("HyDrawTerminator")

                                    If Not acResBuf Is Nothing Then

                                        ' The object was opened for read, so it must be upgraded
                                        ' before Erase.
                                        BlockReferance.UpgradeOpen()
                                        BlockReferance.Erase()
                                        BlockReferance.DowngradeOpen()
                                    End If
                                End If
                            End If
                        Next

                        ' Erasures happen only on commit. An exception aborts the whole batch, so
                        ' either all matches are erased or none are.
                        acTrans.Commit()

                    Catch ex As System.Exception
                        acTrans.Abort()
                    Finally
                        acTrans.Dispose()
                    End Try
                End With
            End If
        End If

    End Function

    ''' <summary>
    ''' Reads "StackData" XData from SymbolID. Each ASCII string entry is resolved as a handle into
    ''' SymbolIDs, and the first 16-bit integer entry becomes StackedOption. The ids are then sorted
    ''' by position. It returns True when the XData exists, and False when it does not or when any
    ''' step throws.
    ''' </summary>
    Public Function IsStackedSymbols(SymbolID As ObjectId, ByRef SymbolIDs As ObjectIdCollection, ByRef StackedOption As Integer) As Boolean
        With acDocument.Database
            Dim acTrans As Transaction = .TransactionManager.StartTransaction

            Try
                ' The collection is cleared first, so a False result for missing XData leaves it
                ' empty.
                SymbolIDs.Clear()
                Dim obj As Entity = acTrans.GetObject(SymbolID, OpenMode.ForRead)

                ' Get the XData 
                Dim rb As ResultBuffer = obj.GetXDataForApplication("StackData")
                Dim count1 As Integer = 0

                If rb IsNot Nothing Then

                    Dim iter As ResultBufferEnumerator = rb.GetEnumerator()

                    While iter.MoveNext()
                        Dim tv As TypedValue = iter.Current
                        ' The type code is compared as text: 1000 is an ASCII string and 1070 a
                        ' 16-bit integer. The application-name entry (1001) matches neither.
                        If tv.TypeCode.ToString.Equals("1000") Then

                            ' Passing False means an unknown handle is not created. The lookup
                            ' either resolves or throws into the Catch.
                            Dim objectId As ObjectId = .GetObjectId(False, New Handle(tv.Value), 0)

                            SymbolIDs.Add(objectId)
                        End If

                        ' count1 keeps only the first integer entry. Later 1070 values are
                        ' ignored.
                        If count1 = 0 Then
                            If tv.TypeCode.ToString.Equals("1070") Then
                                StackedOption = CInt(tv.Value)

                                count1 += 1
                            End If
                        End If

                    End While
                    ' Sorting reads the first id, so XData with no handle entries throws and
                    ' returns False. Because both parameters are ByRef, the caller receives the
                    ' sorted collection.
                    SortStackedSymAccToPos(acTrans, SymbolIDs, StackedOption)
                    Return True
                End If

                Return False

            Catch ex As System.Exception
                acTrans.Abort()
                Return False
            Finally
                acTrans.Dispose()
            End Try
        End With
    End Function

    ''' <summary>
    ''' Orders the stacked symbols by the maximum corner of their extents and records the stack's
    ''' outer corners. The first symbol's "FlipAndRotate" XData supplies FlipRotateOptn from its
    ''' first 16-bit integer. Without it, sides 1 and 2 sort on Y and sides 3 and 4 on X. An odd
    ''' FlipRotateOptn swaps the axis. Sides 1 and 3 come out descending, sides 2 and 4 ascending.
    ''' </summary>
    Private Sub SortStackedSymAccToPos(acTrans As Transaction, ByRef SymbolIDs As ObjectIdCollection, StackSide As Integer)

        Dim SortedSymbolIDs As New ObjectIdCollection()
        Dim FlipRotateOptn As Integer = 0
        Dim FlipOptn As Boolean = False

        Dim objEnt As Entity = acTrans.GetObject(SymbolIDs(0), OpenMode.ForRead)
        If TypeOf objEnt Is BlockReference Then
            ' Get the BlockReference from the entity
            Dim BlockReferance As BlockReference = DirectCast(objEnt, BlockReference)

            ' Get the XData 
            Dim rb As ResultBuffer = BlockReferance.GetXDataForApplication("FlipAndRotate")

            If rb IsNot Nothing Then

                Dim iter As ResultBufferEnumerator = rb.GetEnumerator()

                While iter.MoveNext()
                    Dim tv As TypedValue = iter.Current
                    If Not (tv.TypeCode.ToString.Equals("1070")) Then Continue While

                    FlipRotateOptn = tv.Value
                    Exit While
                End While
            End If
        End If

        ' Each coordinate is a dictionary key. Two symbols sharing the same coordinate make Add
        ' throw, and IsStackedSymbols then returns False. A StackSide outside 1–4 adds nothing.
        Dim DictveSortedSym = New Dictionary(Of Double, ObjectId)
        For Each id As ObjectId In SymbolIDs
            Dim objEnt1 As Entity = acTrans.GetObject(id, OpenMode.ForRead)

            If TypeOf objEnt1 Is BlockReference Then

                ' Get the BlockReference from the entity
                Dim BlockRef As BlockReference = DirectCast(objEnt1, BlockReference)
                Dim symbolMaxpoint As Point3d = BlockRef.GeometryExtentsBestFit.MaxPoint
                If FlipRotateOptn > 0 Then

                    ' Example: with StackSide 3, FlipRotateOptn 1 (odd) sorts on Y and
                    ' FlipRotateOptn 2 (even) sorts on X.
                    If ((StackSide) = 1 And (FlipRotateOptn Mod 2) = 0) Or ((StackSide) = 2 And (FlipRotateOptn Mod 2) = 0) Or ((StackSide) = 3 And (FlipRotateOptn Mod 2) = 1) Or ((StackSide) = 4 And (FlipRotateOptn Mod 2) = 1) Then

                        Dim key As Double = symbolMaxpoint.Y
                        DictveSortedSym.Add(key, id)

                    ElseIf ((StackSide) = 1 And (FlipRotateOptn Mod 2) = 1) Or ((StackSide) = 2 And (FlipRotateOptn Mod 2) = 1) Or ((StackSide) = 3 And (FlipRotateOptn Mod 2) = 0) Or ((StackSide) = 4 And (FlipRotateOptn Mod 2) = 0) Then

                        Dim key As Double = symbolMaxpoint.X
                        DictveSortedSym.Add(key, id)

                    End If

                Else
                    If ((StackSide) = 1 Or (StackSide) = 2) Then

                        Dim key As Double = symbolMaxpoint.Y
                        DictveSortedSym.Add(key, id)

                    ElseIf ((StackSide) = 3 Or (StackSide) = 4) Then

                        Dim key As Double = symbolMaxpoint.X
                        DictveSortedSym.Add(key, id)
                    End If

                End If

            End If
        Next

        Dim key_list As List(Of Double) = DictveSortedSym.Keys.ToList()

        'Sort the keys
        key_list.Sort()

        ' Example: Y keys 5, 12 and 9 on side 1 give the order 12, 9, 5. On side 2 they give 5, 9,
        ' 12.
        If StackSide = 1 Or StackSide = 3 Then
            For x As Integer = key_list.Count - 1 To 0 Step -1
                SortedSymbolIDs.Add(DictveSortedSym(key_list(x)))
            Next
        ElseIf StackSide = 2 Or StackSide = 4 Then
            For Each key As Double In key_list
                SortedSymbolIDs.Add(DictveSortedSym(key))
            Next
        End If

        ' Clear empties the caller's original collection. The ByRef assignment then replaces it
        ' with the sorted one.
        SymbolIDs.Clear()
        SymbolIDs = SortedSymbolIDs

        Dim objEntFirst As Entity = acTrans.GetObject(SymbolIDs(0), OpenMode.ForRead)
        If TypeOf objEntFirst Is BlockReference Then
            ' Get the BlockReference from the entity
            Dim BlockReferance As BlockReference = DirectCast(objEntFirst, BlockReference)
            ' StackMaxPoint comes from the first symbol in sorted order and StackMinPoint from the
            ' last, giving the stack's outer corners at each end.
            StackMaxPoint = BlockReferance.GeometryExtentsBestFit.MaxPoint
            BlockReferance.Dispose()
        End If

        objEnt = acTrans.GetObject(SymbolIDs(SymbolIDs.Count - 1), OpenMode.ForRead)
        If TypeOf objEnt Is BlockReference Then
            ' Get the BlockReference from the entity
            Dim BlockReferance As BlockReference = DirectCast(objEnt, BlockReference)
            StackMinPoint = BlockReferance.GeometryExtentsBestFit.MinPoint
            BlockReferance.Dispose()

        End If

    End Sub

End Class
