Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_InsertSymbol

Partial Public Class ConnectionsManager

    Implements IExtensionApplication

#Region "------ PRIVATE DECLARATIONS ------"

    ''' <summary>
    ''' Pipe-joined command names that ObjectModifiedHandler tests with String.Contains. A command
    ''' counts when its upper-cased name occurs anywhere in this joined text, not only when it
    ''' equals a whole entry.
    ''' </summary>
    Private Const AlignCommandstoHandle As String =
    "LEFTALIGN" & "|" &
    "BOTTOM" & "|" &
    "MIDDLE" & "|" &
    "CENTRE" & "|" &
    "RIGHTALIGN" & "|" &
    "TOP" & "|" &
    "X-AXIS" & "|" &
    "Y-AXIS" & "|" &
    "CC2" & "|" &
    "CANCELCOMMAND"

    ''' <summary>
    ''' Standard editing commands whose object modifications are tracked. The list is searched with
    ''' the same substring test as the other two lists.
    ''' </summary>
    Private Const ModificationCommands As String =
        "U" & "|" &
        "UNDO" & "|" &
        "REVERSE" & "|" &
        "ARRAY" & "|" &
        "BREAK" & "|" &
        "BREAKATPOINT" & "|" &
        "COPY" & "|" &
        "COPYBASE" & "|" &
        "EXTEND" & "|" &
        "JOIN" & "|" &
        "MIRROR" & "|" &
        "MOVE" & "|" &
        "OFFSET" & "|" &
        "SCALE" & "|" &
        "STRETCH" & "|" &
        "TRIM" & "|" &
        "PEDIT" & "|" &
        "BSCALE" & "|" &
        "PASTECLIP" & "|" &
        "GRIP_STRETCH" & "|" &
        "ROTATE" & "|" &
        "DROPGEOM"

    ''' <summary>
    ''' Application commands that move, reshape, reset or delete symbols and connections.
    ''' Modifications made while one of these runs are recorded by ObjectModifiedHandler.
    ''' </summary>
    Private Const HyDrawCommands As String =
        "CREATESTACK" & "|" &
        "ALIGNSYMPORTS" & "|" &
        "ALIGNSYMBOLS" & "|" &
        "MOVESYMBOL" & "|" &
        "FLIPVERTICAL" & "|" &
        "FLIPHORIZONTAL" & "|" &
        "ROTATELEFT" & "|" &
        "ROTATERIGHT" & "|" &
        "STRETCHCON" & "|" &
        "PRESLINE" & "|" &
        "RESERVOIRLINE" & "|" &
        "DRAINLINE" & "|" &
        "SUCTLINE" & "|" &
        "CONTROLLINE" & "|" &
        "WORKINGLINE" & "|" &
        "CUSTOMLINE" & "|" &
        "CUSTLINE1" & "|" &
        "CUSTLINE2" & "|" &
        "CUSTLINE3" & "|" &
        "CUSTLINE4" & "|" &
        "CUSTLINE5" & "|" &
        "RESETCON" & "|" &
        "DELETESYMBOL"

#End Region

#Region "----- METHODS -----"

    ''' <summary>
    ''' For each symbol at either end of the connection that is an insert-type block with three or
    ''' more ports, erases the connected port if its function is "B". It then erases the first line
    ''' in the symbol's definition that touches the connection end point. Returns True only when
    ''' such a line was erased and the transaction committed.
    ''' </summary>
    Private Function DeleteConnInMultipleBPort(ConnectionLine As Polyline) As Boolean
        Dim connectionProp As Connection = GetConnection(acDocument, ConnectionLine.ObjectId)

        Dim ReturnValue As Boolean = False

        If connectionProp IsNot Nothing Then
            ' Nothing happens unless at least one end of the connection is attached to a symbol;
            ' otherwise the result stays False.
            If connectionProp.isEndContsToSymbol = True Or connectionProp.isStartContsToSymbol = True Then
                Dim ConnectedSymbObjIdCollection As New ObjectIdCollection()
                ' The order matters: the start symbol is added first and the end symbol second, so
                ' the counter i below picks the matching port ID and point for each one.
                ConnectedSymbObjIdCollection.Add(connectionProp.StartConnectedToSymbolID)
                ConnectedSymbObjIdCollection.Add(connectionProp.EndConnectedToSymbolID)
                ' i counts loop passes, not processed symbols. Because it still increments for
                ' null or erased IDs, index 0 always means the start end and index 1 the end end.
                Dim i As Short = 0

                ' The symbol helper is created lazily on first use and then kept in the shared
                ' field for later calls.
                If Objsymbolprop Is Nothing Then
                    Objsymbolprop = New SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjhyDrawUnits)
                End If

                Using openCloseTransaction As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                    Try
                        For Each itemID In ConnectedSymbObjIdCollection
                            Dim objectID As ObjectId = itemID

                            ' An unconnected end gives a null ObjectId, which is skipped. For
                            ' example, start on a cartridge and end free gives [startSym, Null]:
                            ' only pass 0 does work, using StartConnectedToPortID and StartPoint.
                            If objectID.IsNull = False And objectID.IsErased = False Then
                                Dim blockReaderEnt As Entity = openCloseTransaction.GetObject(objectID, OpenMode.ForRead)
                                If blockReaderEnt IsNot Nothing Then
                                    Dim IsBlockRef As Boolean = TypeOf blockReaderEnt Is BlockReference
                                    If IsBlockRef = True Then
                                        Dim symbolComp As String = Objsymbolprop.GetComponentTypeGroup(blockReaderEnt)
                                        ' Only symbols whose component group is
                                        ' "SlipinCartridgeInsert" or contains "Insert" are
                                        ' handled; other blocks are left alone.
                                        If symbolComp = "SlipinCartridgeInsert" Or symbolComp.Contains("Insert") Then
                                            blockReaderEnt.UpgradeOpen()
                                            Dim blkRef As BlockReference = DirectCast(blockReaderEnt, BlockReference)
                                            Dim blkTableRec As BlockTableRecord = TryCast(openCloseTransaction.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                                            ' The number of port points decides the case. Symbols
                                            ' with fewer than three ports are not treated as
                                            ' multi-port and keep their ports.
                                            Dim ptColl As Point3dCollection = getSubEntitySymbolPortPoints(openCloseTransaction, blkRef)
                                            Dim conCount As Integer = ptColl.Count

                                            If conCount >= 3 Then
                                                Dim portID As ObjectId
                                                Dim pt As Point3d

                                                If i = 0 Then
                                                    portID = connectionProp.StartConnectedToPortID
                                                    pt = connectionProp.StartPoint
                                                Else
                                                    portID = connectionProp.EndConnectedToPortID
                                                    pt = connectionProp.EndPoint
                                                End If

                                                ' The port the connection is attached to is opened
                                                ' for write so it can be erased once its PORT_NAME
                                                ' attribute shows function "B".
                                                Dim portBlkrecord As BlockReference = DirectCast(openCloseTransaction.GetObject(portID, OpenMode.ForWrite), BlockReference)

                                                Dim IsBPortName As Boolean = False
                                                Dim attco As AttributeCollection = portBlkrecord.AttributeCollection
                                                ' Every attribute is scanned. GetPortNameOfShape
                                                ' splits the PORT_NAME value into a port function
                                                ' and a unique ID through its output parameters.
                                                For iAttco As Integer = 0 To attco.Count - 1
                                                    Dim attref As AttributeReference = openCloseTransaction.GetObject(attco(iAttco), OpenMode.ForRead)
                                                    If attref.Tag.ToUpperInvariant() = "PORT_NAME" Then
                                                        Dim UniqueID As String = String.Empty
                                                        Dim _portFun As String = String.Empty
                                                        GetPortNameOfShape(openCloseTransaction, attref, _portFun, UniqueID)
                                                        If _portFun.Equals("B") Then
                                                            portBlkrecord.Erase()
                                                            IsBPortName = True
                                                        End If
                                                    End If
                                                Next
                                                If IsBPortName = True Then
                                                    ' The symbol's definition is searched for a Line
                                                    ' with either endpoint within tolerance of the
                                                    ' connection point. Both endpoints are moved into
                                                    ' world space with BlockTransform before measuring,
                                                    ' because definition geometry is stored in block
                                                    ' coordinates.
                                                    For Each id As ObjectId In blkTableRec
                                                        Dim ent As Entity = openCloseTransaction.GetObject(id, OpenMode.ForWrite)
                                                        If TypeOf ent Is Line Then
                                                            Dim line As Line = DirectCast(ent, Line)
                                                            ' Exit For stops at the first matching line, so at
                                                            ' most one line is erased per symbol end.
                                                            If DistanceFromPoint(pt, line.StartPoint.TransformBy(blkRef.BlockTransform)) < 0.1 / Consta Or DistanceFromPoint(pt, line.EndPoint.TransformBy(blkRef.BlockTransform)) < 0.1 / Consta Then
                                                                line.Erase()
                                                                ReturnValue = True
                                                                Exit For
                                                            End If
                                                        End If
                                                    Next

                                                    ' Regen redraws the references so the erased
                                                    ' definition geometry disappears from the screen.
                                                    acDocument.Editor.Regen()
                                                End If
                                            End If
                                        End If
                                    End If

                                End If
                            End If

                            ' Advances to the end-side index for the second ID in the collection.
                            i += 1
                        Next

                        ' All erasures for both ends commit together. Any exception aborts every
                        ' change and forces the result back to False.
                        openCloseTransaction.Commit()
                    Catch
                        openCloseTransaction.Abort()
                        ReturnValue = False
                    End Try
                End Using
            End If
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Finds the extension entity linked to this connection through its "SecBPortExtensionXData"
    ''' XData. From that entity's "SICVObjId" data it gets the symbol and the side (LEFT/RIGHT). It
    ''' then erases the symbol's B port on that side together with the extension entity.
    ''' </summary>
    Public Sub DeleteSecBPortConnection(ByVal ConnectionLine As Polyline)
        Dim ConnectionLindObjId As ObjectId = ConnectionLine.ObjectId
        ' Refreshes the shared document field to the active document before starting a transaction
        ' on its database.
        acDocument = Core.Application.DocumentManager.MdiActiveDocument


        Using ts As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction
            Try
                Dim connectionProp As Connection = GetConnection(acDocument, ConnectionLindObjId)
                Dim sbPortBufferProp As ResultBuffer = Nothing
                Dim handletext As String = Nothing
                ' When the connection has no XData at all, handletext stays Nothing and the method
                ' only commits an empty transaction.
                If ConnectionLine.XData = Nothing Then
                Else

                    sbPortBufferProp = ConnectionLine.GetXDataForApplication("SecBPortExtensionXData")
                    ' Index 0 of an XData buffer is the registered application name, so index 1 is
                    ' the first stored value: the handle of the extension entity.
                    handletext = sbPortBufferProp.AsArray()(1).Value
                End If
                If handletext = Nothing Then
                Else
                    Dim objId As ObjectId = GetObjectIDFromHandle(handletext)
                    Dim BPortBufferProp As ResultBuffer = Nothing
                    Dim sicvHandleProp As String = Nothing
                    Dim extensionDirection As String = Nothing
                    Dim ent As Entity = ts.GetObject(objId, OpenMode.ForRead)
                    If ent.XData = Nothing Then
                    Else

                        ' The extension entity's "SICVObjId" XData holds the symbol handle at
                        ' index 1 and the extension direction text at index 2.
                        BPortBufferProp = ent.GetXDataForApplication("SICVObjId")

                        sicvHandleProp = BPortBufferProp.AsArray()(1).Value
                        extensionDirection = BPortBufferProp.AsArray()(2).Value
                        Dim SICVobj As ObjectId = GetObjectIDFromHandle(sicvHandleProp)
                        Dim Symbent As Entity = ts.GetObject(SICVobj, OpenMode.ForRead)
                        If TypeOf Symbent Is BlockReference Then
                            Dim blkRef As BlockReference = DirectCast(Symbent, BlockReference)

                            Dim ptColl As Point3dCollection = getSubEntitySymbolPortPoints(ts, blkRef)
                            Dim conCount As Integer = ptColl.Count

                            ' As in DeleteConnInMultipleBPort, only symbols with at least three
                            ' port points are processed. Even so, the symbol is always flagged as
                            ' graphically modified afterward.
                            If conCount >= 3 Then
                                Dim iGeoExtents As Extents3d = blkRef.GeometricExtents
                                Dim blkTableRec As BlockTableRecord = TryCast(ts.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                                ' Walks the symbol's definition looking for nested port block
                                ' references.
                                Dim itr As BlockTableRecordEnumerator = blkTableRec.GetEnumerator()

                                While itr.MoveNext()
                                    Dim blkEnt As DBObject = ts.GetObject(itr.Current, OpenMode.ForRead)

                                    If TypeOf blkEnt Is BlockReference Then
                                        Dim Innerblkref As BlockReference = DirectCast(blkEnt, BlockReference)
                                        Dim Name As String = ""
                                        ' For a dynamic block the reference's own record may be
                                        ' anonymous, so the name is read from the dynamic base
                                        ' record to recognise "Port".
                                        If Innerblkref.IsDynamicBlock = True Then
                                            Dim dname As BlockTableRecord = DirectCast(ts.GetObject(Innerblkref.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                                            Name = dname.Name
                                        Else
                                            Name = Innerblkref.Name
                                        End If

                                        If Name = "Port" Then

                                            Dim attco As AttributeCollection = Innerblkref.AttributeCollection
                                            For iAttco As Integer = 0 To attco.Count - 1
                                                Dim attref As AttributeReference = ts.GetObject(attco(iAttco), OpenMode.ForRead)
                                                If attref.Tag.ToUpperInvariant() = "PORT_NAME" Then
                                                    Dim portId As String = String.Empty
                                                    Dim portFun As String = String.Empty
                                                    GetPortNameOfShape(ts, attref, portFun, portId)
                                                    If portFun.Equals("B") Then
                                                        ' Decides the port's side by comparing
                                                        ' blkRef.Position.X + AlignmentPoint.X with the
                                                        ' midpoint of the symbol's X extents. For example,
                                                        ' extents 0..10 give midpoint 5, and position 2 plus
                                                        ' alignment 1 gives 3, which is left. That port is
                                                        ' erased only when the direction is "LEFT".
                                                        If (blkRef.Position.X + attref.AlignmentPoint.X) < (iGeoExtents.MinPoint.X + iGeoExtents.MaxPoint.X) / 2 Then
                                                            If extensionDirection.Equals("LEFT") Then
                                                                ' The port and the extension entity are erased
                                                                ' together. Objects are raised to write only for the
                                                                ' erase and lowered again, so the loop keeps reading
                                                                ' them as before.
                                                                Innerblkref.UpgradeOpen()
                                                                Innerblkref.Erase()
                                                                Innerblkref.DowngradeOpen()
                                                                ent.UpgradeOpen()
                                                                ent.Erase()
                                                                ent.DowngradeOpen()

                                                            End If
                                                        Else
                                                            ' Ports at or right of the midpoint are erased only
                                                            ' for a "RIGHT" extension.
                                                            If extensionDirection.Equals("RIGHT") Then
                                                                Innerblkref.UpgradeOpen()
                                                                Innerblkref.Erase()
                                                                Innerblkref.DowngradeOpen()
                                                                ent.UpgradeOpen()
                                                                ent.Erase()
                                                                ent.DowngradeOpen()

                                                            End If
                                                        End If
                                                        ' Regenerates after each B port found, whether or
                                                        ' not anything was erased.
                                                        acDocument.Editor.Regen()
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End While
                            End If
                            ' RecordGraphicsModified makes AutoCAD redraw the reference, because
                            ' its definition contents may have changed.
                            blkRef.UpgradeOpen()
                            blkRef.RecordGraphicsModified(True)
                        End If
                    End If

                End If
                ' Any exception, including a missing XData buffer or an unresolvable handle,
                ' aborts all erasures made in this call.
                ts.Commit()
            Catch
                ts.Abort()
            End Try
        End Using


    End Sub

    ''' <summary>
    ''' This Method Check If User Snap it on Jumping Reference
    ''' Then we have to get this JumpingReference BlockReference 
    ''' from Attach XData to Connection For bypass it.
    ''' </summary>
    Private Sub CheckConnectionHasJumpingReference(acTrans As Transaction, ConnJumpRef As Polyline)
        Dim ConnectionLineObjId As ObjectId = ConnJumpRef.ObjectId
        Try
            acDocument = Core.Application.DocumentManager.MdiActiveDocument
            Dim connProp As Connection = GetConnection(acDocument, ConnectionLineObjId)

            ' The end side is checked before the start side, so a connection attached at both ends
            ' records only its end symbol. The shared StartPoint field must be set before
            ' UpdateXDataConnection runs, because that method passes it on to decide the end name
            ' written.
            If connProp.isEndContsToSymbol Then
                StartPoint = False
                Dim EndConnectedToSymbolID As ObjectId = connProp.EndConnectedToSymbolID
                UpdateXDataConnection(acTrans, EndConnectedToSymbolID, ConnJumpRef)
            ElseIf connProp.isStartContsToSymbol Then
                StartPoint = True
                Dim StartConnectedToSymbolID As ObjectId = connProp.StartConnectedToSymbolID
                UpdateXDataConnection(acTrans, StartConnectedToSymbolID, ConnJumpRef)
            Else
                ' A connection with no attached symbol has its XData cleared.
                ConnJumpRef.XData = Nothing
            End If

        Catch ex As Exception
            ' Failures, such as a null Connection from GetConnection, are reported to the user in
            ' a message box instead of being thrown.
            MsgBox(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the jumping reference's alignment text from its "JumpingReference" XData, then writes
    ''' the reference's handle and alignment onto the connection. Any failure, including a missing
    ''' object or one that cannot be assigned as a BlockReference, is swallowed and leaves the
    ''' connection unchanged.
    ''' </summary>
    Private Sub UpdateXDataConnection(acTrans As Transaction, JumpId As ObjectId, conn As Polyline)
        Try
            Dim JumpingReference As BlockReference = acTrans.GetObject(JumpId, OpenMode.ForRead)
            Dim bufferArrayProp As ResultBuffer = JumpingReference.GetXDataForApplication("JumpingReference")
            ' Make sure the XData is not empty
            Dim feildValue As String = String.Empty
            If bufferArrayProp IsNot Nothing Then
                ' Check the XData buffer for the data we added
                Dim iIndex As Integer = 0
                ' Counting is 1-based and includes the application-name entry, so iIndex 8 is the
                ' seventh stored value. When the buffer is missing or shorter, the alignment
                ' passed on is an empty string.
                For Each tpval As TypedValue In bufferArrayProp
                    iIndex += 1
                    If iIndex = 8 Then
                        feildValue = tpval.Value.ToString().ToUpperInvariant()
                        Exit For
                    End If

                Next

            End If

            ' The handle is stored as text so that it can later be turned back into an ObjectId,
            ' as GetObjectIDFromHandle does elsewhere.
            AttachXDataToConnection(acTrans, JumpingReference.Handle.ToString, feildValue, StartPoint, conn)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Stores a small XML record on the connection under application "JumpingReference": which end
    ''' ("StartPoint"/"EndPoint"), the reference handle and the alignment. The XML is encoded as
    ''' UTF-8 binary XData chunks. The connection is upgraded to write here, so the caller must have
    ''' opened it through acTrans.
    ''' </summary>
    Private Sub AttachXDataToConnection(acTrans As Transaction, JumpingReferenceHandleValue As String, ByVal Alignment As String, Spoint As Boolean, conn As Polyline)

        Dim SymbolXElem As XElement = New XElement("JumpingReference")

        conn.UpgradeOpen()
        acDocument = Core.Application.DocumentManager.MdiActiveDocument

        Dim appName As String = "JumpingReference"
        Dim endName As String = String.Empty
        If Spoint = True Then
            endName = "StartPoint"
        Else
            endName = "EndPoint"
        End If

        Dim displayNameHandle As String = "DisplayNameHandle"
        Dim displayNamelAignment As String = "DisplayNameAlignment"

        Try
            ' An application name must exist in the RegAppTable before XData for it can be
            ' attached; it is registered once and reused afterward.
            Dim objRegTable As RegAppTable = acTrans.GetObject(acDocument.Database.RegAppTableId, OpenMode.ForWrite)

            If Not objRegTable.Has(appName) Then
                Dim objRegAppTblRec As New RegAppTableRecord

                objRegAppTblRec.Name = appName
                objRegTable.Add(objRegAppTblRec)
                acTrans.AddNewlyCreatedDBObject(objRegAppTblRec, True)
            End If

            objRegTable.DowngradeOpen()

            ' Create an XDocument and XElement for our specific XData
            Dim appXDoc As XDocument = New XDocument()
            ' appXDoc was just created empty, so this lookup always returns Nothing and the
            ' element is always built fresh.
            Dim appXEle As XElement = appXDoc.Descendants("JumpingReference").ElementAtOrDefault(0)

            If appXEle Is Nothing = True Then

                Dim itemXEle As XElement = New XElement(displayNameHandle, JumpingReferenceHandleValue)
                Dim addItemXEle As XElement = New XElement("DisplayNameName", endName)
                Dim addItemNameXEle As XElement = New XElement(displayNamelAignment, Alignment)

                ' Child order in the XML is end name, then handle, then alignment.
                SymbolXElem.Add(addItemXEle)
                SymbolXElem.Add(itemXEle)
                SymbolXElem.Add(addItemNameXEle)
                appXDoc.Add(SymbolXElem)
            Else
            End If

            ' Create a ResultBuffer with our UTF-8 encoded data
            Dim rbApp As New ResultBuffer
            ' The buffer must begin with the application-name entry for AutoCAD to attach the
            ' following values to that application.
            rbApp.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, appName))

            Dim encoding As New System.Text.UTF8Encoding()
            Dim xmlBytes As Byte() = encoding.GetBytes(appXDoc.ToString())
            ' Binary XData chunks hold at most 127 bytes, so the XML is split. For example, 300
            ' bytes gives offsets 0, 127 and 254, and chunks of 127, 127 and 46 bytes.
            For offset As Integer = 0 To xmlBytes.Length - 1 Step 127
                Dim chunk(Math.Min(127, xmlBytes.Length - offset) - 1) As Byte
                Array.Copy(xmlBytes, offset, chunk, 0, chunk.Length)
                rbApp.Add(New TypedValue(DxfCode.ExtendedDataBinaryChunk, chunk))
            Next
            ' Assigning XData for this application replaces any earlier jumping-reference data
            ' stored under the same name.
            conn.XData = rbApp
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deep-clone translation handler. It sorts the copied objects into connection lines and
    ''' connection property texts using the source database, then lets
    ''' ChangeDisplayTextHandleOfConnectionLines re-point the copies in the destination database.
    ''' </summary>
    Private Sub BeginDeepCloneTranslation(sender As Object, e As IdMappingEventArgs)
        ' Objects cloned for in-place reference editing are not re-linked.
        If acDocument.CommandInProgress.ToUpperInvariant = "REFEDIT" Then
            Return
        End If
        Dim enumerator As IEnumerator = e.IdMapping.GetEnumerator()
        Dim copyValidConSpls As IdMapping = New IdMapping()
        Dim copyValidConnecText As IdMapping = New IdMapping()

        Dim copyCloneIds As New Dictionary(Of Handle, ObjectId)

        Using transaction1 As Transaction = e.IdMapping.OriginalDatabase.TransactionManager.StartTransaction()

            ' Each pair maps a source object ID (Key) to its clone (Value). The Try inside the
            ' loop lets one unreadable or non-Entity object be skipped without stopping the
            ' others.
            While enumerator.MoveNext()
                Dim idPair1 As IdPair = CType(enumerator.Current, IdPair)
                Try
                    Dim sourcentity As Entity = DirectCast(transaction1.GetObject(idPair1.Key, OpenMode.ForRead), Entity)

                    ' A pair goes into exactly one bucket: valid connections first, otherwise
                    ' connection text, otherwise it is ignored.
                    Dim isValid As Boolean = IsValidConnection(sourcentity)

                    If isValid = True Then
                        copyValidConSpls.Add(idPair1)

                        ' Dictionary.Add throws on a repeated source handle. The catch below skips
                        ' that pair, but it has already been added to copyValidConSpls.
                        copyCloneIds.Add(idPair1.Key.Handle, idPair1.Value)

                    Else
                        Dim isTextValid As Boolean = IsValidConnectionPropText(sourcentity)

                        If isTextValid = True Then
                            copyValidConnecText.Add(idPair1)
                        End If

                    End If
                Catch
                End Try
            End While

            transaction1.Commit()
        End Using

        ' Change the handle of Display name correspond on coning to line 

        Using transaction2 As Transaction = e.IdMapping.DestinationDatabase.TransactionManager.StartTransaction()

            Try
                ' The source-side reads are committed first. The handle rewrite runs in its own
                ' destination transaction, and a failure there aborts only that step.
                ChangeDisplayTextHandleOfConnectionLines(acDocument, transaction2, copyValidConSpls, copyValidConnecText)

                transaction2.Commit()
            Catch
                transaction2.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Gives every nested "PORT" reference in the symbol's definition its own block definition
    ''' name: a freshly generated GUID string. Copies then no longer share port names.
    ''' </summary>
    Private Sub ChangPortIDOfSymbolOnCopy(blkref As BlockReference, acTrans As Transaction)
        Dim blktable As BlockTableRecord = acTrans.GetObject(blkref.BlockTableRecord, OpenMode.ForRead)

        Dim Itr As BlockTableRecordEnumerator = blktable.GetEnumerator

        While (Itr.MoveNext())
            Dim dbobj As DBObject = acTrans.GetObject(Itr.Current, OpenMode.ForRead)

            If TypeOf dbobj Is BlockReference Then
                Dim portBlkref As BlockReference = DirectCast(dbobj, BlockReference)

                Dim Name As String = ""

                ' The name check uses the dynamic base record, but the rename below applies to the
                ' reference's actual record, which for a dynamic block can be its anonymous
                ' representation.
                If portBlkref.IsDynamicBlock = True Then
                    Dim dname As BlockTableRecord = acTrans.GetObject(portBlkref.DynamicBlockTableRecord, OpenMode.ForRead)
                    Name = dname.Name
                Else
                    Name = portBlkref.Name
                End If

                ' The comparison is case-insensitive, so "Port" and "PORT" both match.
                If Name.ToUpperInvariant.Equals("PORT") Then
                    Dim tmptbtr As BlockTableRecord = CType(acTrans.GetObject(portBlkref.BlockTableRecord, OpenMode.ForWrite), BlockTableRecord)

                    Dim newGuidString As String = System.Guid.NewGuid.ToString()
                    tmptbtr.Name = newGuidString
                End If
            End If
        End While
    End Sub

#End Region

#Region "------ EVENT HANDLER ------"

    ''' <summary>
    ''' Collects IDs of objects changed during tracked commands into ModifiedConnections,
    ''' ModifiedEnvelopes and ModifiedSymbols. Each collection gets an ID at most once; those
    ''' collections are emptied again when another document becomes current.
    ''' </summary>
    Private Sub ObjectModifiedHandler(ByVal sender As Object, ByVal e As ObjectEventArgs)

        ' Modifications are ignored until a document has been captured and while it is not the
        ' active one.
        If acDocument Is Nothing Then
            Return
        End If
        If Not acDocument.IsActive Then
            Return
        End If

        Try
            Dim CmdName As String = acDocument.CommandInProgress.ToUpperInvariant()

            ' When no command is running, CommandInProgress is empty and nothing is recorded.
            If CmdName = String.Empty = False And (ModificationCommands.Contains(CmdName) Or HyDrawCommands.Contains(CmdName) Or AlignCommandstoHandle.Contains(CmdName)) Then
                Dim ObjId As ObjectId = e.DBObject.ObjectId
                If TypeOf e.DBObject Is Polyline Then
                    ' Only polylines already registered as connections for this document are
                    ' recorded as modified connections.
                    If PerDocConnections(acDocument).Contains(ObjId) Then
                        If Not ModifiedConnections.Contains(ObjId) Then
                            ModifiedConnections.Add(ObjId)
                        End If
                    End If
                    If Objsymbolprop Is Nothing Then
                        Objsymbolprop = New SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjhyDrawUnits)
                    End If
                    ' The same polyline can be recorded both as a connection and as an envelope;
                    ' the two checks are independent.
                    If Objsymbolprop.IsEnvelope(e.DBObject) Then
                        If Not ModifiedEnvelopes.Contains(ObjId) Then
                            ModifiedEnvelopes.Add(ObjId)
                        End If
                    End If
                ElseIf TypeOf e.DBObject Is BlockReference Then
                    ' Every block reference modified during a tracked command is recorded, whether
                    ' or not it is a symbol.
                    If Not ModifiedSymbols.Contains(e.DBObject.ObjectId) Then
                        ModifiedSymbols.Add(ObjId)
                    End If
                End If
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the block editor is open, going by the BLOCKEDITOR system variable: it
    ''' returns True only when the variable reads 1.
    ''' </summary>
    Public Function IsOpenINBE() As Boolean
        Dim bckvalue As Integer
        bckvalue = Core.Application.GetSystemVariable("BLOCKEDITOR")
        If bckvalue = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Switches the shared state to the document that became current. acDocument is replaced,
    ''' settings are reloaded, and every tracking collection is replaced with an empty one, because
    ''' ObjectIds belong to a single database.
    ''' </summary>
    Private Sub DocsManager_BecameCurrent(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        Try
            ' Check Document is nothing 
            If e.Document Is Nothing Then
                Return
            End If
            acDocument = e.Document

            UpdateSetting()
            ' Fresh collections are created here, so no IDs from the previously current document
            ' carry over.
            ErasedSymbol = New ObjectIdCollection
            StackedObjectIDs = New ObjectIdCollection

            ModifiedSymbols = New ObjectIdCollection
            ModifiedConnections = New ObjectIdCollection
            ModifiedEnvelopes = New ObjectIdCollection
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
