' Keeps port-to-terminator links and envelope placement consistent for symbol block references.
' Before a shared insert's definition is split into a uniquely named copy, each nested Port block
' is stamped with its own handle under PreviousHandle xdata. After the copy, ports are matched by
' that stamp, the terminator XML and the port's TerminatorHandle xdata are rewritten with the new
' handles, and the stamp is cleared. A separate path reads a port's EnvelopeData xdata, tests the
' port against envelope polylines, rotates and relocates it onto the edge it touches, and
' refreshes the envelope, or strips the xdata when the port touches no envelope.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Text
Imports HyDrawCAD2024_Utility
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports HyDrawCAD_InsertSymbol
Imports ZalviNex2024_Utility.CUtility
Imports LicenseInfo
Imports JalnoVik.Software.Licensing
Imports ZalviNex2024_DataInterface
Imports Autodesk.AutoCAD.PlottingServices
Imports Autodesk.AutoCAD.Windows


Partial Public Class ConnectionsManager
    Implements IExtensionApplication

#Region "SCSS"

#End Region
    'changes 存檔後文字顯示為「BS or BS」
    Private Sub ChangeBlockDefinitionForSICV(ByVal objID As ObjectId, ByVal acTrans As Transaction)

        ' Objsymbolprop is created on first use and reused by later calls. It supplies the
        ' component type group here and the xdata reader passed on to the terminator update.
        If Objsymbolprop Is Nothing Then
            Objsymbolprop = New ZalviNex_InsertSymbol.SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjhyDrawUnits)
        End If
        Dim TerminatorReferenceCollection As New ObjectIdCollection

        Try
            Dim objblkref As BlockReference = CType(acTrans.GetObject(objID, OpenMode.ForRead), BlockReference)
            Dim ComponentType As String = Objsymbolprop.GetComponentTypeGroup(objblkref)
            ' Only symbols whose component type group contains "Insert" are processed. Any other
            ' block reference leaves this method without changes.
            If ComponentType = "SlipinCartridgeInsert" Or ComponentType.Contains("Insert") Then

                ' The PreviousHandle stamps are written before the definition is copied so that
                ' Wblock carries them into the cloned Port entities, whose handles differ from the
                ' originals.
                TerminatorReferenceCollection = InsertPreviousHandleBeforeChangingBlockDef(objblkref, acTrans)
                Dim acblkTblRec = CType(acTrans.GetObject(objblkref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)

                ' A definition used by more than one reference gets its own copy, so edits to this
                ' symbol do not reach the others. With a single reference the existing definition
                ' is kept and the port handles stay the same.
                If acblkTblRec.GetBlockReferenceIds(True, False).Count > 1 Then

                    ' Wblock writes the definition into a separate database. Insert with an empty
                    ' block name brings it back into the drawing as a new block table record and
                    ' returns its id.
                    Dim acblkTblRecClone As Database = acDocument.Database.Wblock(acblkTblRec.ObjectId)

                    Dim acblkId As ObjectId = acDocument.Database.Insert(String.Empty, acblkTblRecClone, True)
                    objblkref.UpgradeOpen()
                    ' Re-pointing the reference needs write access, which is why UpgradeOpen comes
                    ' first.
                    objblkref.BlockTableRecord = acblkId

                    acblkTblRec = CType(acTrans.GetObject(acblkId, OpenMode.ForWrite), BlockTableRecord)
                    ' A fresh GUID name keeps the copy distinct from the source definition and
                    ' from copies made by earlier calls.
                    acblkTblRec.Name = Guid.NewGuid().ToString
                    acblkTblRecClone.Dispose()
                End If

                ' With no terminators linked to the ports there is nothing to relink, and the
                ' PreviousHandle stamps stay on the ports.
                If TerminatorReferenceCollection.Count > 0 Then

                    ' objblkref now points to the copy when one was made, so the port lookup
                    ' inside sees the new Port entities and their new handles.
                    UpdateTerminatorHandleAfterChangingBlockDef(objblkref, TerminatorReferenceCollection, acTrans, Objsymbolprop)

                End If
            End If

        Catch ex As System.Exception
            ' Errors go unchanged to the caller, which owns acTrans and decides whether to abort.
            Throw
        End Try

    End Sub
    'end changes 存檔後文字顯示為「BS or BS」
    Private Function InsertPreviousHandleBeforeChangingBlockDef(ByVal Blkref As BlockReference, ByVal acTrans As Transaction) As ObjectIdCollection
        ' For each nested Port block that carries TerminatorHandle xdata, this collects the
        ' terminator id and stamps the port with its own current handle. The ids are returned in
        ' the order the ports are enumerated.
        Dim objblockTabRecOfGivenBlockRef As BlockTableRecord = CType(acTrans.GetObject(Blkref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)

        Dim acBlockTableRecordIter As BlockTableRecordEnumerator = objblockTabRecOfGivenBlockRef.GetEnumerator()
        Dim resultbuffer As New ResultBuffer
        Dim TypedValue() As TypedValue
        Dim TerminatorIDcolls As New ObjectIdCollection
        ' The application name must be registered in the database before xdata under it can be
        ' assigned.
        Call PublicFunctions.RegisterApplication(acTrans, "PreviousHandle")
        While acBlockTableRecordIter.MoveNext()
            ' Each nested entity is opened for write because a port's XData is replaced below.
            Dim ent As Entity = CType(acTrans.GetObject(acBlockTableRecordIter.Current, OpenMode.ForWrite), Entity)
            If TypeOf ent Is BlockReference Then
                Dim Terminatorblk As BlockReference = CType(ent, BlockReference)
                Dim Ternsname As String = ""
                ' A dynamic block reference can point to an anonymous definition, so the name of
                ' its dynamic base definition is used instead. The test below ignores case.
                If Terminatorblk.IsDynamicBlock Then
                    Dim DynBlkTblRec As BlockTableRecord = CType(acTrans.GetObject(Terminatorblk.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    Ternsname = DynBlkTblRec.Name
                Else
                    Ternsname = Terminatorblk.Name
                End If

                If Ternsname.ToUpperInvariant = "PORT" Then

                    resultbuffer = Terminatorblk.GetXDataForApplication("TerminatorHandle")
                    If Not resultbuffer Is Nothing Then
                        ' Item 0 is the application name and item 1 is the stored terminator
                        ' handle text, which goes to PublicFunctions.GetObjectIDFromHandle.
                        TypedValue = resultbuffer.AsArray
                        TerminatorIDcolls.Add(PublicFunctions.GetObjectIDFromHandle(TypedValue(1).Value.ToString))
                        resultbuffer = New ResultBuffer
                        resultbuffer.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "PreviousHandle"))
                        ' The handle is stored as its decimal Long value. This is the same form
                        ' written into the terminator XML, so the later string comparison can
                        ' match.
                        resultbuffer.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), Terminatorblk.Handle.Value))
                        ' Assigning XData for PreviousHandle leaves the port's TerminatorHandle
                        ' xdata in place.
                        Terminatorblk.XData = resultbuffer
                    End If
                End If
            End If
        End While
        Return TerminatorIDcolls
    End Function
    ''' <summary>
    ''' Relinks each terminator in TerCol to the port in the symbol's current definition whose
    ''' PreviousHandle stamp equals the PortHandle in the terminator's XML. For example, a
    ''' terminator with PortHandle 5678 matches the port stamped 5678. That port then receives the
    ''' terminator's handle, the terminator receives the symbol and port handles, and the stamp is
    ''' removed.
    ''' </summary>
    Private Sub UpdateTerminatorHandleAfterChangingBlockDef(ByVal Blkref As BlockReference, ByVal TerCol As ObjectIdCollection, ByVal acTrans As Transaction, ByVal osym As SymbolProperty)
        Dim portIdCol As New ObjectIdCollection
        Dim objblockTabRecOfGivenBlockRef As BlockTableRecord = CType(acTrans.GetObject(Blkref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)

        Dim acBlockTableRecordIter As BlockTableRecordEnumerator = objblockTabRecOfGivenBlockRef.GetEnumerator()
        Dim resultbuffer As New ResultBuffer
        While acBlockTableRecordIter.MoveNext()
            Dim ent As Entity = CType(acTrans.GetObject(acBlockTableRecordIter.Current, OpenMode.ForWrite), Entity)
            If TypeOf ent Is BlockReference Then
                Dim Terminatorblk As BlockReference = CType(ent, BlockReference)
                Dim Ternsname As String = ""
                If Terminatorblk.IsDynamicBlock Then
                    Dim DynBlkTblRec As BlockTableRecord = CType(acTrans.GetObject(Terminatorblk.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    Ternsname = DynBlkTblRec.Name
                Else
                    Ternsname = Terminatorblk.Name
                End If

                If Ternsname.ToUpperInvariant = "PORT" Then
                    ' Ports are gathered first so the matching loop below can test every
                    ' terminator against all of them.
                    portIdCol.Add(Terminatorblk.ObjectId)
                End If
            End If
        End While

        For Each Id As ObjectId In TerCol
            Dim BlockInsert As BlockReference = CType(acTrans.GetObject(Id, OpenMode.ForRead), BlockReference)

            ' The xdata is read as text and parsed as XML with a TerminatorInfo element holding a
            ' PortHandle child, the shape that UpdateTerminatorXData writes.
            Dim AdditionalData As String = osym.ReadEntityXDataAsString(BlockInsert, "JalnoVikTerminator")

            Dim ConnTerminator As XDocument = XDocument.Parse(AdditionalData)
            ' Only the first TerminatorInfo element is consulted.
            Dim PortHandle As String = ConnTerminator.Descendants("TerminatorInfo")(0).Element("PortHandle").Value
            For Each Porthid As ObjectId In portIdCol
                Dim PortblkRef As BlockReference = CType(acTrans.GetObject(Porthid, OpenMode.ForRead), BlockReference)
                Dim Portresultbuffer As ResultBuffer = PortblkRef.GetXDataForApplication("PreviousHandle")
                If Not Portresultbuffer Is Nothing Then
                    Dim PortTypedValue As TypedValue() = Portresultbuffer.AsArray
                    ' Both sides are decimal handle strings, so equal text means this port is the
                    ' clone of the one the terminator pointed to.
                    If PortHandle = PortTypedValue(1).Value.ToString Then
                        Call UpdateTerminatorXData(BlockInsert, Blkref.Handle.Value.ToString, PortblkRef.Handle.Value.ToString)
                        UpdatePortTerminatorHandle(PortblkRef, BlockInsert.Handle.Value.ToString)
                        ' UpdatePortTerminatorHandle leaves the port downgraded to read, so write
                        ' access is restored before the stamp is cleared.
                        If Not PortblkRef.IsWriteEnabled Then PortblkRef.UpgradeOpen()

                        'remove the prev handle to portblk
                        Dim Newresultbuffer As New ResultBuffer
                        ' A buffer holding only the application name clears that application's
                        ' xdata from the port. Other applications' xdata remain.
                        Newresultbuffer.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "PreviousHandle"))
                        PortblkRef.XData = Newresultbuffer
                        ' Each terminator is linked to the first matching port only. A terminator
                        ' with no matching port keeps its old xdata.
                        Exit For
                    End If
                End If
            Next
        Next
    End Sub
    'start changes 存檔後文字顯示為「BS or BS」
    Private Function GetAllTerminatorInDrawing() As ObjectIdCollection
        Dim allterCol As New ObjectIdCollection()
        Dim sfilterType() As TypedValue
        ReDim sfilterType(0)
        sfilterType.SetValue(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "JalnoVikTerminator"), 0)
        Dim sfilter As New SelectionFilter(sfilterType)
        ' Filtering on group 1001 selects every entity in the drawing that carries
        ' JalnoVikTerminator xdata. When nothing matches, Value is Nothing and an empty collection
        ' is returned.
        Dim Result As PromptSelectionResult = acDocument.Editor.SelectAll(sfilter)
        Dim sset As SelectionSet = Result.Value

        If Not sset Is Nothing Then
            Dim ids() As ObjectId = sset.GetObjectIds
            For Each Id As ObjectId In ids
                allterCol.Add(Id)
            Next
        End If
        Return allterCol
    End Function
    ''' <summary>
    ''' Replaces the port's TerminatorHandle xdata with the given handle text. The port must already
    ''' be open for write, and it is left open for read afterwards.
    ''' </summary>
    Private Sub UpdatePortTerminatorHandle(ByVal PortblkRef As BlockReference, ByVal TerHandle As String)
        Dim newresBuff As New ResultBuffer
        newresBuff.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "TerminatorHandle"))
        newresBuff.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), TerHandle))
        PortblkRef.XData = newresBuff
        PortblkRef.DowngradeOpen()
    End Sub
    ''' <summary>
    ''' Overwrites the terminator's JalnoVikTerminator xdata with freshly built XML naming its
    ''' symbol and port. Any earlier contents are replaced, not merged.
    ''' </summary>
    Private Sub UpdateTerminatorXData(ByVal TerminBlkRef As BlockReference, ByVal SymbolHandle As String, ByVal PortHandle As String)
        Try
            Dim listOfTerValue As New XDocument
            Dim TerminatorInfo As New XElement("TerminatorInfo")
            Dim TerSub As XElement = New XElement("SymbolHandle", SymbolHandle)
            TerminatorInfo.Add(TerSub)
            TerSub = New XElement("PortHandle", PortHandle)
            TerminatorInfo.Add(TerSub)
            listOfTerValue.Add(TerminatorInfo)
            ' XDocument.ToString yields the XML without a declaration. For example, SymbolHandle
            ' 1234 and PortHandle 5678 give one TerminatorInfo element with those two children.
            Dim xmlstring As String = listOfTerValue.ToString

            Dim resultBuffer As New ResultBuffer()
            resultBuffer.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "JalnoVikTerminator"))
            Dim encoding As New ASCIIEncoding
            ' The XML is stored as a binary chunk of ASCII bytes. Handle values are decimal
            ' digits, so the encoding keeps them intact.
            resultBuffer.Add(New TypedValue(CInt(DxfCode.ExtendedDataBinaryChunk), encoding.GetBytes(xmlstring)))
            ' The reference is expected to arrive open for read, and it is returned to read after
            ' the write.
            TerminBlkRef.UpgradeOpen()
            TerminBlkRef.XData = resultBuffer
            TerminBlkRef.DowngradeOpen()
        Catch ex As System.Exception
            Throw
        End Try
    End Sub
    'end changes 存檔後文字顯示為「BS or BS」
    Private Sub UpdatePortEnvelopeData(ByVal PortId As ObjectId, ByVal EnvelopeCollection As ObjectIdCollection)
        ' When no collection is passed, every envelope found by
        ' PublicFunctions.SelectAllHyDrawEnvelopes is tested.
        If EnvelopeCollection Is Nothing Then
            EnvelopeCollection = PublicFunctions.SelectAllHyDrawEnvelopes(acDocument)
        End If
        Dim PortblkRef As BlockReference
        ' This method owns the transaction: it commits on success, aborts on any exception without
        ' rethrowing, and always disposes it.
        Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
        Dim PortInsideEnvelope As Boolean = False
        ' 5 is the code for no edge, the same value PortPositionOnEnvelope returns when no edge is
        ' touched. The codes 0, 1, 2 and 4 mark sides.
        Dim PortPosition As Integer = 5
        Dim EnvLineHandle As String = String.Empty
        Dim PortEnvRestrict As Boolean = True
        Dim Rotationangle As Double = 0
        Try

            PortblkRef = CType(acTrans.GetObject(PortId, OpenMode.ForRead), BlockReference)

            Dim EnvlpDataResBuff As ResultBuffer = PortblkRef.GetXDataForApplication("EnvelopeData")
            If Not EnvlpDataResBuff Is Nothing Then
                ' EnvelopeData fields are told apart by group code rather than by order: 1041 is
                ' the restriction flag, 1040 the side code, 1000 the envelope handle and 1042 the
                ' rotation.
                For Each TV As TypedValue In EnvlpDataResBuff
                    If TV.TypeCode = DxfCode.ExtendedDataDist Then
                        PortEnvRestrict = CBool(TV.Value)
                    ElseIf TV.TypeCode = DxfCode.ExtendedDataReal Then
                        PortPosition = CInt(TV.Value)
                    ElseIf TV.TypeCode = DxfCode.ExtendedDataAsciiString Then
                        EnvLineHandle = CStr(TV.Value)
                    ElseIf TV.TypeCode = DxfCode.ExtendedDataScale Then
                        Rotationangle = CDbl(TV.Value)
                    End If
                Next
            End If


            For Each eId As ObjectId In EnvelopeCollection
                ' Every id is cast to Polyline. Any failure here aborts the whole transaction.
                Dim acEnvPolyline As Polyline = CType(acTrans.GetObject(eId, OpenMode.ForRead), Polyline)
                Dim LineDelFlag As Boolean = True
                Dim PortPostn As Integer = 5
                Dim ExternalLine As Line = Nothing
                Dim Rotationangle2 As Double = 0
                ' The handle is kept as text so the stored EnvLineHandle can match either this
                ' value or the envelope's current handle.
                Dim EnvlpHandle As String = CStr(oEntOriginalHandle(acEnvPolyline))
                Dim PortMoveOtherEnv As Boolean = False
                ' A port that touches this envelope is marked as inside, which keeps its
                ' EnvelopeData from being removed after the loop.
                If CheckPortEnvelopIntersection(acEnvPolyline, PortblkRef, PortPostn, LineDelFlag, ExternalLine, PortMoveOtherEnv) Then
                    PortInsideEnvelope = True

                    'update the ntr1 based on the port and envelope
                    If EnvLineHandle = acEnvPolyline.ObjectId.Handle.Value.ToString Or EnvLineHandle = EnvlpHandle Then
                        If Not PortPostn = 5 Then
                            Rotationangle2 = RotatePortOneLineToAnother(acDocument, acTrans, PortblkRef, PortPostn, PortPosition)
                            RotateExternalPortMoveToEnvelope(acTrans, ExternalLine, PortblkRef, Rotationangle2, PortPostn, PortMoveOtherEnv)
                            ExternalLine = Nothing
                        End If
                        RelocatePort(acTrans, PortblkRef, EnvlpDataResBuff, acEnvPolyline, PortPostn, PortEnvRestrict, Rotationangle2)
                    Else
                        If Not PortPostn = 5 Then
                            ' An empty handle means the port was never placed on an envelope, so
                            ' the angle comes only from the port-layout rules. Otherwise the port
                            ' is first rotated from its old side.
                            If EnvLineHandle = "" Then
                                Rotationangle2 = RotateExternalPortMoveToEnvelope(acTrans, ExternalLine, PortblkRef, PortPostn)
                            Else
                                Rotationangle2 = RotatePortOneLineToAnother(acDocument, acTrans, PortblkRef, PortPostn, PortPosition)
                                RotateExternalPortMoveToEnvelope(acTrans, ExternalLine, PortblkRef, Rotationangle2, PortPostn)
                            End If
                            ExternalLine = Nothing
                        End If
                        ' Both branches finish by relocating the port with the computed angle,
                        ' which stays 0 when PortPostn is 5.
                        RelocatePort(acTrans, PortblkRef, EnvlpDataResBuff, acEnvPolyline, PortPostn, PortEnvRestrict, Rotationangle2)
                    End If

                    acEnvPolyline.UpgradeOpen()
                    ' RecordGraphicsModified needs write access, hence the upgrade and downgrade
                    ' around it. It makes the envelope redraw.
                    acEnvPolyline.RecordGraphicsModified(True)
                    acEnvPolyline.DowngradeOpen()

                ElseIf CheckPortEnvelopIntersection(acEnvPolyline, Nothing, PortPostn, LineDelFlag, ExternalLine, PortMoveOtherEnv) Then
                    acEnvPolyline.UpgradeOpen()
                    acEnvPolyline.RecordGraphicsModified(True)
                    acEnvPolyline.DowngradeOpen()
                End If
            Next
            ' A port that touches no envelope loses its EnvelopeData, so stale side and handle
            ' values are not reused on the next call.
            If PortInsideEnvelope = False Then
                Dim Edata As New ResultBuffer()
                Edata = PortblkRef.GetXDataForApplication("EnvelopeData")
                If Not Edata Is Nothing Then
                    RemoveXdataFromPort(acTrans, PortblkRef)
                End If

            End If
            acTrans.Commit()
        Catch ex As System.Exception
            ' Any failure discards every rotation, relocation and xdata change made in this call,
            ' and the exception is not passed on.
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Turns a port symbol toward an envelope edge and returns the angle in degrees passed to
    ''' RotateExternalPortSymbol. A nonzero RotationAngle is used as given. With 0, the angle is
    ''' derived from the layout of exactly two nested "Port" blocks, the edge direction and the side
    ''' code.
    ''' </summary>
    Private Shared Function RotateExternalPortMoveToEnvelope(ByVal oTrans As Transaction, ByVal acLine As Line, ByVal oPortBlk As BlockReference, Optional ByVal RotationAngle As Double = 0, Optional ByVal LinePosition As Double = 5, Optional IsEnvelopeAntiClock As Boolean = False) As Double
        Dim objblockTabRec As BlockTableRecord = CType(oTrans.GetObject(oPortBlk.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
        Dim acBlockTableRecordIter As BlockTableRecordEnumerator = objblockTabRec.GetEnumerator()
        Dim PortCount As Integer = 0
        Dim portPosCol As New Point3dCollection
        Dim PortRotation As Integer
        While acBlockTableRecordIter.MoveNext()
            Dim ent As Entity = CType(oTrans.GetObject(acBlockTableRecordIter.Current, OpenMode.ForRead), Entity)
            If TypeOf ent Is BlockReference Then
                Dim Terminatorblk As BlockReference = CType(ent, BlockReference)
                If Terminatorblk.Name = "Port" Then
                    ' Nested positions are transformed by the outer block transform so they share
                    ' world coordinates with the edge line. This name test is case-sensitive and
                    ' uses Name directly.
                    portPosCol.Add(Terminatorblk.Position.TransformBy(oPortBlk.BlockTransform))
                    PortCount = PortCount + 1
                End If
            End If
        End While

        ' With a nonzero angle or any port count other than 2, the layout rules are skipped. When
        ' no rule matches, PortRotation keeps its default of 0.
        If RotationAngle = 0 And PortCount = 2 Then
            If Math.Abs(acLine.StartPoint.Y - acLine.EndPoint.Y) <= 0.1 Then

                ' For example, on a horizontal edge with side 0, ports at (10,20) and (10,5) share
                ' X within 0.1 and the first is higher, which gives -180. On side 1 the same
                ' layout gives 0.
                If LinePosition = 0 Then 'left
                    If Math.Abs(portPosCol(0).X - portPosCol(1).X) <= 0.1 And portPosCol(0).Y > portPosCol(1).Y Then
                        PortRotation = -180
                    ElseIf Math.Abs(portPosCol(0).X - portPosCol(1).X) <= 0.1 And portPosCol(0).Y < portPosCol(1).Y Then
                        PortRotation = 0
                    ElseIf Math.Abs(portPosCol(0).Y - portPosCol(1).Y) <= 0.1 And portPosCol(0).X > portPosCol(1).X Then
                        PortRotation = -90
                    ElseIf Math.Abs(portPosCol(0).Y - portPosCol(1).Y) <= 0.1 And portPosCol(0).X < portPosCol(1).X Then
                        PortRotation = 90
                    End If
                ElseIf LinePosition = 1 Then
                    If Math.Abs(portPosCol(0).X - portPosCol(1).X) <= 0.1 And portPosCol(0).Y > portPosCol(1).Y Then
                        PortRotation = 0
                    ElseIf Math.Abs(portPosCol(0).X - portPosCol(1).X) <= 0.1 And portPosCol(0).Y < portPosCol(1).Y Then
                        PortRotation = -180
                    ElseIf Math.Abs(portPosCol(0).Y - portPosCol(1).Y) <= 0.1 And portPosCol(0).X > portPosCol(1).X Then
                        PortRotation = 90
                    ElseIf Math.Abs(portPosCol(0).Y - portPosCol(1).Y) <= 0.1 And portPosCol(0).X < portPosCol(1).X Then
                        PortRotation = -90
                    End If
                End If

            ElseIf Math.Abs(acLine.StartPoint.X - acLine.EndPoint.X) <= 0.1 Then

                ' Vertical edges use sides 2 and 4. For example, ports at (5,10) and (20,10) on
                ' side 2 share Y and the first lies to the left, which gives -180.
                If LinePosition = 2 Then 'down
                    If Math.Abs(portPosCol(0).X - portPosCol(1).X) <= 0.1 And portPosCol(0).Y > portPosCol(1).Y Then
                        PortRotation = -90
                    ElseIf Math.Abs(portPosCol(0).X - portPosCol(1).X) <= 0.1 And portPosCol(0).Y < portPosCol(1).Y Then
                        PortRotation = 90
                    ElseIf Math.Abs(portPosCol(0).Y - portPosCol(1).Y) <= 0.1 And portPosCol(0).X > portPosCol(1).X Then
                        PortRotation = 0
                    ElseIf Math.Abs(portPosCol(0).Y - portPosCol(1).Y) <= 0.1 And portPosCol(0).X < portPosCol(1).X Then
                        PortRotation = -180
                    End If
                ElseIf LinePosition = 4 Then
                    If Math.Abs(portPosCol(0).X - portPosCol(1).X) <= 0.1 And portPosCol(0).Y > portPosCol(1).Y Then
                        PortRotation = 90
                    ElseIf Math.Abs(portPosCol(0).X - portPosCol(1).X) <= 0.1 And portPosCol(0).Y < portPosCol(1).Y Then
                        PortRotation = -90
                    ElseIf Math.Abs(portPosCol(0).Y - portPosCol(1).Y) <= 0.1 And portPosCol(0).X > portPosCol(1).X Then
                        PortRotation = -180
                    ElseIf Math.Abs(portPosCol(0).Y - portPosCol(1).Y) <= 0.1 And portPosCol(0).X < portPosCol(1).X Then
                        PortRotation = 0
                    End If
                End If
            End If
        Else
            PortRotation = CInt(RotationAngle)
        End If
        ' The flip adds 180 to any angle other than 0 and 180. So -90 becomes 90, -180 becomes 0
        ' and 90 becomes 270.
        If IsEnvelopeAntiClock = True Then
            If PortRotation <> 0 And PortRotation <> 180 Then
                PortRotation = PortRotation + 180

            End If
        End If
        RotateExternalPortSymbol(oTrans, oPortBlk, PortRotation)
        Return PortRotation
    End Function
    'start changes Envelope端子拉到外面無法自動移回內
    Public Function PortPositionOnEnvelope(ByVal LineID As ObjectId, ByVal PortSymbol As BlockReference) As Integer
        Dim PortPostn As Integer = 5
        Dim acLine As Line = Nothing
        Dim Portmaxpt As Point3d = PortSymbol.GeometryExtentsBestFit().MaxPoint
        Dim Portminpt As Point3d = PortSymbol.GeometryExtentsBestFit().MinPoint

        ' A closed rectangle built from the best-fit extents stands in for the port's outline in
        ' the intersection test.
        Dim acExtPort As New Polyline()
        acExtPort.AddVertexAt(0, New Point2d(Portminpt.X, Portminpt.Y), 0, 0, 0)
        acExtPort.AddVertexAt(1, New Point2d(Portmaxpt.X, Portminpt.Y), 0, 0, 0)
        acExtPort.AddVertexAt(2, New Point2d(Portmaxpt.X, Portmaxpt.Y), 0, 0, 0)
        acExtPort.AddVertexAt(3, New Point2d(Portminpt.X, Portmaxpt.Y), 0, 0, 0)
        acExtPort.Closed = True

        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction()
        Try
            Dim acEntity As Entity = CType(acTrans.GetObject(LineID, OpenMode.ForRead), Entity)
            If TypeOf acEntity Is Polyline Then
                Dim pline As Polyline = DirectCast(acEntity, Polyline)
                ' The last pass pairs the final vertex with the first, so the closing segment is
                ' tested even on an open polyline. Arc bulges are ignored because each segment is
                ' a straight Line.
                For ii As Integer = 0 To pline.NumberOfVertices - 1
                    If acLine IsNot Nothing Then acLine.Dispose()
                    If pline.NumberOfVertices > ii + 1 Then
                        acLine = New Line(pline.GetPoint3dAt(ii), pline.GetPoint3dAt(ii + 1))
                    Else
                        acLine = New Line(pline.GetPoint3dAt(ii), pline.GetPoint3dAt(0))
                    End If
                    Dim acIntersecColl As New Point3dCollection()
                    Dim ivoid As New IntPtr()
                    ' OnBothOperands keeps only points lying on both the segment and the
                    ' rectangle, so an edge counts when it touches or crosses the port's extents.
                    acLine.IntersectWith(acExtPort, Intersect.OnBothOperands, acIntersecColl, ivoid, ivoid)
                    If acIntersecColl.Count > 0 Then

                        Dim vectorlineborder As Vector3d = acLine.StartPoint.GetVectorTo(acLine.EndPoint)
                        ' Only axis-parallel edges are classified, by their direction. For
                        ' example, (0,0) to (100,0) gives 0, and (100,50) to (100,0) gives 4. A
                        ' touched slanted edge is skipped and the search continues.
                        If vectorlineborder.IsParallelTo(Vector3d.XAxis) Then
                            If acLine.StartPoint.X < acLine.EndPoint.X Then
                                ' Returning inside Try skips Commit, but Finally still disposes
                                ' the transaction, the temporary line and the rectangle. Nothing
                                ' was modified, so nothing is lost.
                                Return 0 'Left
                            ElseIf acLine.StartPoint.X > acLine.EndPoint.X Then
                                Return 1 'Right
                            End If
                        ElseIf vectorlineborder.IsParallelTo(Vector3d.YAxis) Then
                            If acLine.StartPoint.Y < acLine.EndPoint.Y Then
                                Return 2 'Down
                            ElseIf acLine.StartPoint.Y > acLine.EndPoint.Y Then
                                Return 4 'Up
                            End If
                        End If
                    End If
                Next
            End If
            acTrans.Commit()
        Catch ex As System.Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
            If acLine IsNot Nothing Then acLine.Dispose()
            acExtPort.Dispose()
        End Try

        ' 5 comes back when the entity is not a polyline, no axis-parallel edge touches the port,
        ' or an exception occurred.
        Return PortPostn
    End Function
    'end changes Envelope端子拉到外面無法自動移回內

End Class
