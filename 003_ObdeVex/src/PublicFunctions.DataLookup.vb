' Looks up drawing data for AutoCAD connection lines and symbol block references, and tidies
' connection polylines. Selection helpers filter the whole drawing for INSERT entities carrying
' the ConXdataAppName registered application. Property readers go from an entity's extension
' dictionary Xrecord, through an XML string, to a named section and attribute. Drawing-level
' settings come from the named objects dictionary's own extension dictionary. Most routines open
' their own transaction and turn any exception into an empty string, Nothing, or a partial result
' instead of throwing.
Imports System.Windows.Forms
Imports HyDrawCAD_ObjectsManager
Imports System.IO.Path
Imports System.Math
Imports HyDrawCAD_Jumpingreferance
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.GraphicsSystem
Imports Autodesk.AutoCAD.EditorInput
Imports System.Xml
Imports HyDraw.UnitsConverter.clsUnitConverter
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.WindowsNative
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_DesignNote
Imports HyDrawCAD_CommonFunction
Imports HyDrawCAD_DataInterface
Imports Autodesk.AutoCAD.Internal
Imports System.Security
Imports HyDraw.UnitsConverter
Imports Autodesk.AutoCAD.Colors
Imports System.Runtime.InteropServices
Imports VestLocalization

Partial Public Module PublicFunctions

    ''' <summary>
    ''' Finds, inside the current long transaction's origin block, the symbol or connection whose
    ''' original-handle string matches the selected entity's. Returns Nothing when that string is
    ''' empty, when no long transaction is active, when nothing matches, or on any exception.
    ''' </summary>
    Public Function ReadChildDataUsingParentOrigin(ByVal SelectedEntity As Entity, ByVal acDoc As Document) As Entity

        ' The match key is taken before any transaction or lock is opened; entities without an
        ' original handle end the search immediately.
        Dim strOrigin As String = oEntOriginalHandle(SelectedEntity)

        ReadChildDataUsingParentOrigin = Nothing
        If strOrigin = String.Empty Then Return Nothing
        Dim acTrasManager As Transaction

        Dim acBlkTblRcd As BlockTableRecord
        Dim acTblRcdEnum As BlockTableRecordEnumerator

        ' Returns ObjectId.Null when the document has no active long transaction. In that case the
        ' loop below is skipped and the result stays Nothing.
        Dim acLongTransID As ObjectId = Autodesk.AutoCAD.ApplicationServices.Application.LongTransactionManager.CurrentLongTransactionFor(acDoc)
        Dim oLongTrans As LongTransaction
        ' The document is locked for the whole read so the origin block's contents cannot change
        ' while it is being enumerated.
        Using doclock As DocumentLock = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            acTrasManager = acDoc.Database.TransactionManager.StartTransaction()
            Using acTrasManager

                Try
                    If acLongTransID <> ObjectId.Null Then
                        oLongTrans = acLongTransID.GetObject(OpenMode.ForWrite)
                        Dim blockId As ObjectId
                        blockId = oLongTrans.OriginBlock
                        acBlkTblRcd = blockId.GetObject(OpenMode.ForRead)
                        acTblRcdEnum = acBlkTblRcd.GetEnumerator()
                        Dim oEntity As Entity
                        Do While acTblRcdEnum.MoveNext()
                            oEntity = acTrasManager.GetObject(acTblRcdEnum.Current, OpenMode.ForRead)

                            ' Only entities that pass the symbol or connection checks are
                            ' compared, so other geometry in the origin block is never returned
                            ' even if it carries the same handle string.
                            If (IsValidSymbol(oEntity) Or IsValidConnection(oEntity)) Then
                                Dim strCurrentOrigin As String = oEntOriginalHandle(oEntity)
                                ' The first match wins. If several entities share the origin
                                ' string, later ones are ignored.
                                If strCurrentOrigin = strOrigin Then
                                    ReadChildDataUsingParentOrigin = oEntity
                                    Exit Do
                                End If
                            End If
                        Loop
                    End If

                    acTrasManager.Commit()
                Catch ex As Exception
                    ' An exception anywhere in the walk aborts the transaction, but a match
                    ' already assigned to the result is still returned.
                    acTrasManager.Abort()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the IDs of every block reference in the drawing that has the application's xdata and
    ''' that SymbolProperty classifies as a port. Passing an existing SymbolProperty lets a caller
    ''' reuse one instance across calls.
    ''' </summary>
    Public Function SelectAllPorts(ByVal acDoc As Autodesk.AutoCAD.ApplicationServices.Document, Optional ByVal objsymbolprop As SymbolProperty = Nothing) As ObjectIdCollection
        SelectAllPorts = New ObjectIdCollection
        ' An OpenCloseTransaction is used so each object can be disposed right after it is
        ' checked.
        Using acTransMgr As OpenCloseTransaction = acDoc.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                Dim ids() As ObjectId
                Dim ftype(1) As TypedValue
                ' Filter slot 0 limits the selection to block inserts, and slot 1 to entities
                ' carrying xdata under ConXdataAppName. Both conditions must hold.
                ftype.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 0)
                ftype.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, ConXdataAppName), 1)
                Dim oSelectionFilter As SelectionFilter = New SelectionFilter(ftype)
                ' SelectAll scans the whole drawing without prompting. A status other than OK, for
                ' example when nothing matches, leaves the returned collection empty.
                Dim PromtSelRes As PromptSelectionResult = acDoc.Editor.SelectAll(oSelectionFilter)
                Dim selSet As SelectionSet = PromtSelRes.Value
                If PromtSelRes.Status = PromptStatus.OK Then
                    ' The helper is built only when a selection exists, so an empty drawing never
                    ' constructs one.
                    If objsymbolprop Is Nothing Then
                        objsymbolprop = New SymbolProperty(acDoc)
                    End If
                    selSet = PromtSelRes.Value
                    If Not selSet Is Nothing Then
                        ids = selSet.GetObjectIds()
                        For Each idI As ObjectId In ids
                            Dim ent As DBObject = acTransMgr.GetObject(idI, OpenMode.ForRead)
                            If TypeOf ent Is BlockReference Then
                                Dim ent1 As BlockReference = ent
                                If objsymbolprop.IsPortSymbol(ent1) Then
                                    SelectAllPorts.Add(ent.ObjectId)
                                End If
                            End If
                            ' Each object is disposed after the check; only its ObjectId is kept
                            ' in the result.
                            ent.Dispose()
                        Next
                    End If
                End If
                acTransMgr.Commit()
            Catch
                ' Any failure aborts, but the collection already holds the IDs added before the
                ' error, so callers can receive a partial list.
                acTransMgr.Abort()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Uses the same whole-drawing filter as SelectAllPorts but keeps every matching block
    ''' reference, ports and non-ports alike.
    ''' </summary>
    Public Function SelectAllSymbols(ByVal acDoc As Autodesk.AutoCAD.ApplicationServices.Document) As ObjectIdCollection
        SelectAllSymbols = New ObjectIdCollection
        Using acTransMgr As OpenCloseTransaction = acDoc.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                Dim ids() As ObjectId
                Dim ftype(1) As TypedValue
                ftype.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 0)
                ftype.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, ConXdataAppName), 1)
                Dim oSelectionFilter As SelectionFilter = New SelectionFilter(ftype)
                Dim PromtSelRes As PromptSelectionResult = acDoc.Editor.SelectAll(oSelectionFilter)
                Dim selSet As SelectionSet = PromtSelRes.Value
                If PromtSelRes.Status = PromptStatus.OK Then
                    Dim objsymbolprop As New SymbolProperty(acDoc)
                    selSet = PromtSelRes.Value
                    If Not selSet Is Nothing Then
                        ids = selSet.GetObjectIds()
                        For Each idI As ObjectId In ids
                            Dim ent As DBObject = acTransMgr.GetObject(idI, OpenMode.ForRead)
                            If TypeOf ent Is BlockReference Then
                                Dim ent1 As BlockReference = ent
                                ' Unlike SelectAllPorts, no symbol classification is applied here.
                                SelectAllSymbols.Add(ent.ObjectId)
                            End If
                            ent.Dispose()
                        Next
                    End If
                    objsymbolprop = Nothing
                End If
                acTransMgr.Commit()
            Catch
                acTransMgr.Abort()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns True only when the external license check reports True. The message it writes into
    ''' mvarResult is discarded.
    ''' </summary>
    Public Function CheckLicense() As Boolean
        Dim clslicensechk As New HyDrawCAD2024_LicenseCheck.CLicenseCheck
        Dim mvarResult As String = String.Empty
        Dim blnlisence As Boolean = False
        If clslicensechk.CheckLicenseOnCommandRun(mvarResult) = True Then
            blnlisence = True
        End If
        clslicensechk = Nothing
        Return blnlisence
    End Function

    ''' <summary>
    ''' Returns the text of the first attribute whose upper-cased tag equals strItemIDTag, or an
    ''' empty string when the block has no such attribute.
    ''' </summary>
    Public Function GetItemID(ByVal blkRef As BlockReference, ByVal myTrans As Transaction) As String
        GetItemID = String.Empty
        Dim blkAttcoll As AttributeCollection = blkRef.AttributeCollection
        Dim attRef As AttributeReference
        For Each attributeID As ObjectId In blkAttcoll
            attRef = myTrans.GetObject(attributeID, OpenMode.ForRead)
            ' The tag is upper-cased before comparing, so strItemIDTag must itself be upper-case
            ' for any match to occur.
            If attRef.Tag.ToUpperInvariant = strItemIDTag Then

                GetItemID = attRef.TextString
                attRef.Dispose()
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' If the polyline lives inside a block definition rather than model space, returns the item ID
    ''' of the first direct reference to that block. Otherwise it returns an empty string, and
    ''' errors also give an empty string.
    ''' </summary>
    Private Function GetSubsystemItemIDFormConnection(ByVal acTrans As Transaction, ByVal acPline As Polyline) As String
        GetSubsystemItemIDFormConnection = ""
        Try
            Dim objBlkTblRecord As BlockTableRecord
            objBlkTblRecord = acTrans.GetObject(acPline.OwnerId, OpenMode.ForRead)
            Dim allBlkIDs As ObjectIdCollection
            ' The arguments request direct references only and skip the validity check. The first
            ' ID in this collection is the reference used below.
            allBlkIDs = objBlkTblRecord.GetBlockReferenceIds(True, False)
            If allBlkIDs.Count > 0 Then
                ' Connections drawn directly in model space belong to no subsystem, so they yield
                ' an empty string even though model space has references.
                If SymbolUtilityServices.GetBlockModelSpaceId(acPline.Database) <> acPline.OwnerId Then
                    Dim objBlkRef As BlockReference
                    objBlkRef = acTrans.GetObject(allBlkIDs.Item(0), OpenMode.ForRead)
                    GetSubsystemItemIDFormConnection = GetItemID(objBlkRef, acTrans)
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Erases a connection polyline in the active document's transaction and tells the user which
    ''' line was removed, choosing among four messages based on which identifiers are known.
    ''' </summary>
    Private Sub DeleteConnectionLine(ByVal acPline As Polyline)
        Dim objResManager As New ResManager
        acDocument = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using acTrans As Transaction = acDocument.TransactionManager.StartTransaction()
            Try
                ' The subsystem ID, start point and line ID are all read before Erase so the
                ' message can still describe the removed line.
                Dim strSubsystemitemid As String = GetSubsystemItemIDFormConnection(acTrans, acPline)
                Dim strConnectionStartpoint As String = acPline.StartPoint.ToString
                Dim strConnectionitemid As String = GetPropValue(acTrans, acPline, strItemIDIntName, strInternalProperties)
                ' The polyline may have been opened read-only by the caller, so it is upgraded
                ' before erasing.
                If acPline.IsWriteEnabled = False Then
                    acPline.UpgradeOpen()
                End If
                acPline.Erase()
                ' For example, a line with ID L1 inside subsystem S1 gets the first message. With
                ' no IDs at all, only the start-point coordinates identify it.
                If strSubsystemitemid <> "" And strConnectionitemid <> "" Then
                    MsgBox(objResManager.GetString("ConnectionLineHavingLineID") & strConnectionitemid & objResManager.GetString("PresentInSubsystem") & strSubsystemitemid & objResManager.GetString("IsDeleted"))
                ElseIf strSubsystemitemid <> "" And strConnectionitemid = "" Then
                    MsgBox(objResManager.GetString("ConnectionLine") & objResManager.GetString("PresentInSubsystem") & strSubsystemitemid & objResManager.GetString("IsDeleted"))
                ElseIf strSubsystemitemid = "" And strConnectionitemid <> "" Then
                    MsgBox(objResManager.GetString("ConnectionLineHavingLineID") & strConnectionitemid & objResManager.GetString("IsDeleted"))
                Else
                    MsgBox(objResManager.GetString("ConnectionLinePresentAtLocation") & strConnectionStartpoint & objResManager.GetString("IsDeleted"))
                End If
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Collapses doubled arc pairs in a connection polyline. Returns True only when the line had
    ''' more than 10000 vertices and was deleted instead, and False otherwise, including after a
    ''' swallowed exception.
    ''' </summary>
    Public Function RemoveExtraVertices(ByVal acPline As Polyline) As Boolean
        Dim pts3dc As New Point2dCollection
        Dim lcvnum As Integer = acPline.NumberOfVertices
        Dim ctr As Integer = 0
        Dim tolerance As Geometry.Tolerance = New Geometry.Tolerance(0.0001, 0.0001)
        Try
            ' Lines above this vertex count are erased through DeleteConnectionLine, which also
            ' shows the user a message.
            If lcvnum > 10000 Then
                DeleteConnectionLine(acPline)
                Return True
            End If
            If acPline.IsWriteEnabled = False Then
                acPline.UpgradeOpen()
            End If
            ' Keeping ctr below vertex count minus 3 guarantees indices ctr+2 and ctr+3 exist, so
            ' both removals below stay in range.
            While ctr < lcvnum - 3
                ' A pair is collapsed only when vertex ctr and vertex ctr+2 both start arcs and
                ' share the same position within 0.0001.
                If ((acPline.GetBulgeAt(ctr) <> 0) And (acPline.GetBulgeAt(ctr + 2) <> 0)) Then
                    If acPline.GetPoint2dAt(ctr).IsEqualTo(acPline.GetPoint2dAt(ctr + 2), tolerance) Then
                        ' Each call removes the vertex at ctr+2, and the second call removes what
                        ' was originally ctr+3. For A,B,A,B,D with arcs at both A vertices, the
                        ' result is A,B,D.
                        acPline.RemoveVertexAt(ctr + 2)
                        acPline.RemoveVertexAt(ctr + 2)
                        Dim boolcheck As Boolean = False
                        ' Repeats the collapse at the same ctr while another arc-starting copy of
                        ' point ctr follows two places later, within the same ctr+3 bound.
                        While (boolcheck = False)
                            If ctr + 3 < acPline.NumberOfVertices AndAlso ((acPline.GetBulgeAt(ctr + 2) <> 0)) AndAlso acPline.GetPoint2dAt(ctr).IsEqualTo(acPline.GetPoint2dAt(ctr + 2), tolerance) Then
                                acPline.RemoveVertexAt(ctr + 2)
                                acPline.RemoveVertexAt(ctr + 2)
                            Else
                                boolcheck = True
                            End If
                        End While
                    End If
                End If
                ctr = ctr + 1
                ' The count is refreshed because removals shrink the polyline and the loop bound
                ' must follow it.
                lcvnum = acPline.NumberOfVertices
            End While
            ' The polyline is returned to read mode so a caller's read-only handle is left as it
            ' was given.
            acPline.DowngradeOpen()
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' For every vertex that starts an arc, removes the first vertex found at that point together
    ''' with the vertex after it, unless that vertex is the line's start or end. Points are collected before any removal because removing vertices
    ''' shifts indices. Each point is therefore searched again, and the first error silently
    ''' abandons the rest.
    ''' </summary>
    Public Sub RemoveArcsFromPolyLine(ByVal acPline As Polyline)
        Try
            Dim pts3dc As New Geometry.Point2dCollection
            Dim i As Integer
            ' Every vertex is scanned, including the last, whose bulge only matters for closed
            ' polylines.
            For i = 0 To acPline.NumberOfVertices - 1
                If acPline.GetBulgeAt(i) <> 0 Then
                    pts3dc.Add(acPline.GetPoint2dAt(i))
                End If
            Next i
            For Each pt As Geometry.Point2d In pts3dc
                Dim intvertindex As Integer = GetVertexIndexToRemove(acPline, pt)
                If intvertindex <> -1 Then
                    If acPline.GetPoint3dAt(intvertindex) <> acPline.StartPoint AndAlso acPline.GetPoint3dAt(intvertindex) <> acPline.EndPoint Then
                        acPline.RemoveVertexAt(intvertindex)
                        acPline.RemoveVertexAt(intvertindex)
                    End If
                End If
            Next
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns the index of the first vertex equal to pt under the default tolerance, or -1 when
    ''' there is none.
    ''' </summary>
    Private Function GetVertexIndexToRemove(ByVal acPline As Polyline, ByVal pt As Geometry.Point2d) As Integer
        ' The last vertex is never returned, so a vertex always follows the index.
        ' RemoveArcsFromPolyLine relies on this to remove two vertices in a row.
        For i As Integer = 0 To acPline.NumberOfVertices - 2
            If pt.IsEqualTo(acPline.GetPoint2dAt(i)) Then
                Return i
            End If
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' After entities are cloned, points each cloned connection line at its cloned display texts.
    ''' It rewrites the stored text handles and attaches line xdata to texts that belonged to the
    ''' source line.
    ''' </summary>
    Friend Sub ChangeDisplayTextHandleOfConnectionLines(ByVal acDocument As Document, ByVal acTrans As Transaction, _
                                                             ByVal ConLineIDMapping As IdMapping, ByVal PropTextIDMapping As IdMapping)
        ' Keys are source text handles as decimal strings, matching the form used for handles
        ' stored on the lines.
        Dim dictPropTextMapID As New System.Collections.Generic.Dictionary(Of String, ObjectId)
        For Each textMap As IdPair In PropTextIDMapping
            dictPropTextMapID.Add(textMap.Key.Handle.Value.ToString, textMap.Value)
        Next

        Dim conMap As IdPair
        For Each conMap In ConLineIDMapping
            ' The cloned line is opened for write because ReplaceOldTextHandlesInLine may rewrite
            ' its stored handles.
            Dim acImpLine As Polyline = acTrans.GetObject(conMap.Value, OpenMode.ForWrite)

            Dim displayTextHandles As Collection = GetDisplayTextHandles(acImpLine)

            If displayTextHandles.Count > 0 Then
                Dim dictOldNewTextHandles As New Dictionary(Of String, String)

                For Each dispTextHandle As String In displayTextHandles
                    ' Handles with no cloned text, for example texts that were not part of the
                    ' copy, are left unchanged on the line.
                    If dictPropTextMapID.ContainsKey(dispTextHandle) Then
                        Dim acText As MText = acTrans.GetObject(dictPropTextMapID(dispTextHandle), OpenMode.ForWrite)

                        ' Add throws on a duplicate key, so one line must not list the same
                        ' display-text handle twice.
                        dictOldNewTextHandles.Add(dispTextHandle, acText.Handle.Value.ToString())
                        Dim linehandle As String = GetLineHandleOfDisplayText(acText)
                        ' Xdata is attached only when the cloned text still records the source
                        ' line's handle. This keeps texts shared with other lines from being
                        ' re-bound to this one.
                        If linehandle = conMap.Key.Handle.Value.ToString() Then
                            AddXdataToDisplayText(acDocument, acTrans, acText, acImpLine)
                        End If

                        acText.DowngradeOpen()
                        acText.Dispose()
                    End If
                Next

                ' Lines whose texts were not cloned keep their original handle list.
                If dictOldNewTextHandles.Count > 0 Then
                    ReplaceOldTextHandlesInLine(acImpLine, dictOldNewTextHandles)
                End If
            End If
            acImpLine.DowngradeOpen()
            acImpLine.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Uses only X and Y, so points that differ only in Z give 0. Math.Sqrt never returns a
    ''' negative result.
    ''' </summary>
    Public Function DistanceFromPoint(ByVal Pt1 As Point3d, ByVal Pt2 As Point3d) As Double
        Return Math.Abs(Math.Sqrt((Pt1.X - Pt2.X) * (Pt1.X - Pt2.X) + (Pt1.Y - Pt2.Y) * (Pt1.Y - Pt2.Y)))
    End Function
    Public Sub Log(ByVal str As String)
    End Sub

    ''' <summary>
    ''' Opens its own transaction on the active document and returns the connection's item-ID
    ''' property, or an empty string on failure.
    ''' </summary>
    Public Function GetLineID(ByVal oConnection As Polyline) As String
        acDocument = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Using actrans As Transaction = acDocument.TransactionManager.StartTransaction()
            GetLineID = String.Empty
            Try
                GetLineID = GetPropValue(actrans, oConnection, strItemIDIntName, strInternalProperties)
                actrans.Commit()
            Catch ex As Exception
                actrans.Abort()
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Reads one property from a connection's XML Xrecord. Under the root's first child, it finds
    ''' the section named SectionName, then the first node whose internal-name attribute equals
    ''' InternalName, and returns that node's value attribute.
    ''' </summary>
    Public Function GetPropValue(ByVal actrans As Transaction, ByVal oConnection As Polyline, ByVal InternalName As String, ByVal SectionName As String) As String
        If IsValidConnection(oConnection) Then
            Dim resBuf As ResultBuffer = GetXRecordData(actrans, oConnection)
            If resBuf Is Nothing Then
                Return String.Empty
            End If
            Dim strXML As String = GetStrFromBuffer(resBuf)
            Dim xmlDoc As New XmlDocument
            ' Clearing the resolver stops LoadXml from fetching any external DTD or entity
            ' referenced in the stored text.
            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception
                Return String.Empty
            End Try
            ' Only the first top-level node's children are searched, so the stored XML must begin
            ' directly with its root element.
            If xmlDoc.ChildNodes.Item(0).ChildNodes.Count > 0 Then
                Dim node As XmlNode
                For i As Integer = 0 To xmlDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                    If xmlDoc.ChildNodes.Item(0).ChildNodes.Item(i).Name = SectionName Then
                        For Each node In xmlDoc.ChildNodes.Item(0).ChildNodes.Item(i).ChildNodes
                            ' A node lacking the internal-name attribute makes GetNamedItem return
                            ' Nothing and throw here. This exception is not caught inside this
                            ' method.
                            If node.Attributes.GetNamedItem(strInternalName).InnerText = InternalName Then
                                Return node.Attributes.GetNamedItem(strValue).InnerText
                            End If
                        Next
                    End If
                Next
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the data of the Xrecord stored under ConXdataAppName in the entity's extension
    ''' dictionary. Returns Nothing when there is no dictionary, no such entry, or on any error.
    ''' </summary>
    Public Function GetXRecordData(ByVal Trans As Transaction, ByVal oEntity As Entity) As ResultBuffer
        Try
            If oEntity.ExtensionDictionary.IsNull Then Return Nothing
            Dim dbDict As DBDictionary = Trans.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
            Dim xRec As Xrecord
            Try
                ' GetAt throws for a missing key; the inner Catch turns that into Nothing.
                Dim idXrec As ObjectId = dbDict.GetAt(ConXdataAppName)
                xRec = Trans.GetObject(idXrec, OpenMode.ForRead)
                Return xRec.Data
            Catch ex As Exception
                Return Nothing
            End Try
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the drawing's unit setting from the DrawingUnit Xrecord. Its first value is converted
    ''' through a string and integer into the enum.
    ''' </summary>
    Public Function ReadSymbolDrawingUnit(ByVal oDB As Autodesk.AutoCAD.DatabaseServices.Database) As HyDrawCAD2024_Utility.Settings.EnumUnitType
        ' Nothing on an enum result is its zero value, which is returned when the record is
        ' missing or unreadable.
        ReadSymbolDrawingUnit = Nothing
        Try
            Dim resbuffer As ResultBuffer = ReadDocumentXData(oDB, "DrawingUnit")
            If resbuffer IsNot Nothing Then
                ReadSymbolDrawingUnit = CType(CInt(((resbuffer.AsArray(0)).Value).ToString), HyDrawCAD2024_Utility.Settings.EnumUnitType)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Looks up a named Xrecord in the named objects dictionary's extension dictionary. Returns
    ''' Nothing when the database is Nothing, the dictionary is absent, or the key is missing.
    ''' </summary>
    Private Function ReadDocumentXData(ByVal oDB As Database, ByVal XRecordName As String) As ResultBuffer
        ReadDocumentXData = Nothing
        If Not oDB Is Nothing Then
            Using acTrans As OpenCloseTransaction = oDB.TransactionManager.StartOpenCloseTransaction()
                Try
                    Dim dbDict As DBDictionary = acTrans.GetObject(oDB.NamedObjectsDictionaryId,
                               OpenMode.ForRead)
                    Dim IDExtDict As ObjectId = dbDict.ExtensionDictionary

                    If Not IDExtDict.IsNull Then
                        Dim dbDict1 As DBDictionary = acTrans.GetObject(IDExtDict, OpenMode.ForRead)
                        Dim xReco As Xrecord
                        ' GetAt throws for a missing name. The Catch aborts the transaction and
                        ' the result stays Nothing.
                        xReco = acTrans.GetObject(dbDict1.GetAt(XRecordName), OpenMode.ForRead)
                        ReadDocumentXData = xReco.Data
                    End If
                    acTrans.Commit()
                Catch
                    acTrans.Abort()
                End Try
            End Using
        End If
    End Function

End Module
