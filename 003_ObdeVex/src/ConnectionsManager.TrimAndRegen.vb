' Keeps connection polylines and their attached annotations consistent after drawing edits.
' DeleteTextofErasedEnvelope scans model space and erases texts, balloons and design notes whose
' stored handle or SymbolID matches an entry in erasedEnvelopes. For trim and break,
' SaveTrimmedConnectionProperties first captures the source connection's properties into the
' shared TrimmedConnection field. AddPropertiesToTrimmedConnections later writes them onto the
' pieces in TrimmedOrBreakedConnLines through CopyDisplayPropertiesAndLabel, then clears the
' field. The two Regenerate methods select tagged entities and flag their graphics as modified so
' they redraw, and the failed-or-cancelled command handler either clears saved connection data or
' finishes the command through CommandEndedHandler.
Option Strict Off
Option Explicit On
Imports System.Collections.ObjectModel
Imports ObdeVex.PublicFunctions
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports HyDrawCAD2024_Utility
Imports HyDrawSystem
Imports HyDrawCAD_ObjectsManager
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_JumpingReferance
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD_DataInterface
Imports System.Collections.Generic
Imports System.Xml.Linq
Imports System.Text

Partial Public Class ConnectionsManager
    Implements IExtensionApplication

    ''' <summary>
    ''' Walks every model-space entity in one transaction. Handles are compared as the decimal text
    ''' of Handle.Value, so a stored handle must use that form: an envelope whose Handle.Value is
    ''' 255 matches "255", not the hexadecimal "FF".
    ''' </summary>
    Public Sub DeleteTextofErasedEnvelope()
        Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
        ' The document lock is needed because matched entities are erased. It is released in
        ' Finally whether the pass commits or aborts.
        Dim acDocumentLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Try
            Dim acBlckTbl As BlockTable = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)
            Dim acBlockTblRec As BlockTableRecord = acTrans.GetObject(acBlckTbl.Item(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            Dim objectEnumerator As BlockTableRecordEnumerator = acBlockTblRec.GetEnumerator()
            While objectEnumerator.MoveNext()
                Dim acEnt As Entity = acTrans.GetObject(objectEnumerator.Current, OpenMode.ForRead)
                If TypeOf acEnt Is DBText Then
                    ' DBText entities are matched through the envelope handle read from the text
                    ' itself. An empty result means the text is not tied to an envelope, so it is
                    ' skipped.
                    Dim EnvelopeHandle As String = PublicFunctions.GetEnvHandleOfDisplayText(acEnt)
                    If EnvelopeHandle <> String.Empty Then
                        ' Exit For stops at the first match, so an entity is erased at most once
                        ' even if erasedEnvelopes holds the same id twice.
                        For Each erasedObjId As ObjectId In Me.erasedEnvelopes
                            If EnvelopeHandle = erasedObjId.Handle.Value.ToString() Then
                                ' The entity is opened for write only when it must be erased. It
                                ' goes back to read afterwards because the rest of the loop only
                                ' reads.
                                acEnt.UpgradeOpen()
                                acEnt.Erase()
                                acEnt.DowngradeOpen()
                                Exit For
                            End If
                        Next
                    End If
                Else
                    ' Non-text entities are checked through binary xdata chunks stored under the
                    ' balloon application name. Each chunk is decoded as UTF-8 and parsed as a
                    ' whole XML document, and its first SymbolID element is compared with the
                    ' erased handles.
                    Dim xdata As ResultBuffer = acEnt.GetXDataForApplication("HyDrawBalloon")
                    If xdata Is Nothing = False Then
                        For Each rb As TypedValue In xdata
                            ' The per-chunk Try skips any chunk that is not valid XML or has no
                            ' SymbolID. In that case ElementAtOrDefault returns Nothing and
                            ' reading .Value throws. The remaining chunks are still checked.
                            Try
                                If rb.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                                    Dim bData() As Byte = rb.Value
                                    Dim strData As String = ByteArrayToStr(bData)

                                    Dim xmlDoc As XDocument = XDocument.Parse(strData)
                                    Dim SymNamevalueElement As XElement = xmlDoc.Descendants("SymbolID").ElementAtOrDefault(0)
                                    Dim SymNamevalue As String = SymNamevalueElement.Value
                                    For Each erasedObjId As ObjectId In Me.erasedEnvelopes
                                        If SymNamevalue = erasedObjId.Handle.Value.ToString() Then
                                            acEnt.UpgradeOpen()
                                            acEnt.Erase()
                                            acEnt.DowngradeOpen()
                                            Exit For
                                        End If
                                    Next
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If

                    ' The same SymbolID check is repeated for xdata stored under the design-notes
                    ' application name.
                    xdata = acEnt.GetXDataForApplication("HyDrawDesignNotes")
                    If xdata Is Nothing = False Then
                        For Each rb As TypedValue In xdata
                            Try
                                If rb.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                                    Dim bData() As Byte = rb.Value
                                    Dim strData As String = ByteArrayToStr(bData)

                                    Dim xmlDoc As XDocument = XDocument.Parse(strData)
                                    Dim SymNamevalueElement As XElement = xmlDoc.Descendants("SymbolID").ElementAtOrDefault(0)
                                    Dim SymNamevalue As String = SymNamevalueElement.Value
                                    For Each erasedObjId As ObjectId In Me.erasedEnvelopes
                                        If SymNamevalue = erasedObjId.Handle.Value.ToString() Then
                                            acEnt.UpgradeOpen()
                                            acEnt.Erase()
                                            acEnt.DowngradeOpen()
                                            Exit For
                                        End If
                                    Next
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
                acEnt.Dispose()
            End While
            ' All erasures from the pass are committed together. Any exception outside the
            ' per-chunk catches aborts the transaction, so none of them are kept.
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acDocumentLock.Dispose()
            acTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Decodes with a default UTF8Encoding, which replaces invalid byte sequences instead of
    ''' throwing. This lets a damaged chunk reach XDocument.Parse and fail there inside the caller's
    ''' Try.
    ''' </summary>
    Public Shared Function ByteArrayToStr(dBytes() As Byte) As String
        Dim str As String
        Dim UE As UTF8Encoding = New UTF8Encoding()
        str = UE.GetString(dBytes)
        Return str
    End Function

    ''' <summary>
    ''' Selects every LWPOLYLINE that also matches the extended-data string filter; both filter
    ''' entries must match. Each selected entity is then flagged with RecordGraphicsModified so its
    ''' graphics are regenerated when the transaction commits.
    ''' </summary>
    Public Sub RegenerateConnections()

        Dim ObjectIdArray() As ObjectId
        Dim flts(1) As Autodesk.AutoCAD.DatabaseServices.TypedValue
        flts.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(DxfCode.Start, "LWPOLYLINE"), 0)
        flts.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(DxfCode.ExtendedDataAsciiString, "VESTHyDraw"), 1)
        Dim selfilter As New Autodesk.AutoCAD.EditorInput.SelectionFilter(flts)
        Dim psr As PromptSelectionResult = acDocument.Editor.SelectAll(selfilter)
        Dim selectionSet As SelectionSet = psr.Value
        ' When nothing matches, SelectAll returns a status other than OK and the method does
        ' nothing.
        If psr.Status = PromptStatus.OK Then
            selectionSet = psr.Value
            If selectionSet IsNot Nothing Then
                ObjectIdArray = selectionSet.GetObjectIds()
                If ObjectIdArray.Count > 0 Then
                    ' An OpenCloseTransaction is used here, and the lock is taken inside it. The
                    ' Finally releases the lock before the Using block disposes the transaction.
                    Using ObjectTransaction As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                        Dim acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
                        Try
                            For Each ObjectID As ObjectId In ObjectIdArray
                                Dim acEnt As Entity = CType(ObjectTransaction.GetObject(ObjectID, OpenMode.ForRead), Entity) 'Need to open for write, otherwise COM is not invoked
                                acEnt.UpgradeOpen()
                                acEnt.RecordGraphicsModified(True)
                                acEnt.DowngradeOpen()
                                acEnt.Dispose()
                            Next
                            ObjectTransaction.Commit()
                        Catch Ex As Exception
                            ' A failure on any entity aborts the whole batch, so no entity in it
                            ' is flagged.
                            ObjectTransaction.Abort()
                        Finally
                            acDocLock.Dispose()
                        End Try
                    End Using
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same redraw pass as RegenerateConnections, but it selects by a single extended-data string
    ''' filter. Here the document lock is held around both the selection and the transaction.
    ''' </summary>
    Public Sub RegenerateErrorFlags()

        Using doclock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            Dim ObjectIdArray() As ObjectId
            Dim flts(0) As Autodesk.AutoCAD.DatabaseServices.TypedValue
            flts.SetValue(New Autodesk.AutoCAD.DatabaseServices.TypedValue(DxfCode.ExtendedDataAsciiString, "HyDrawNetListErrorDot"), 0)
            Dim selfilter As New Autodesk.AutoCAD.EditorInput.SelectionFilter(flts)
            Dim psr As PromptSelectionResult = acDocument.Editor.SelectAll(selfilter)
            Dim selectionSet As SelectionSet = psr.Value
            If psr.Status = PromptStatus.OK Then
                selectionSet = psr.Value
                If selectionSet IsNot Nothing Then
                    ObjectIdArray = selectionSet.GetObjectIds()
                    If ObjectIdArray.Count > 0 Then
                        Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
                        Try
                            For Each ObjectID As ObjectId In ObjectIdArray
                                Dim acEnt As Entity = CType(acTrans.GetObject(ObjectID, OpenMode.ForRead), Entity) 'Need to open for write, otherwise COM is not invoked
                                acEnt.UpgradeOpen()
                                acEnt.RecordGraphicsModified(True)
                                acEnt.DowngradeOpen()
                                acEnt.Dispose()
                            Next
                            acTrans.Commit()
                        Catch Ex As Exception
                            acTrans.Abort()
                        Finally
                            acTrans.Dispose()
                        End Try
                    End If
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reads the connection's model and internal properties into a fresh Connection stored in
    ''' TrimmedConnection. AddPropertiesToTrimmedConnections later consumes that object.
    ''' </summary>
    Private Sub SaveTrimmedConnectionProperties(ConnId As ObjectId)
        Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
        Try
            Dim acEnt1 As Entity = CType(acTrans.GetObject(ConnId, OpenMode.ForRead), Entity)
            Dim obFunc As New ConnectionProperties(Me.acDocument)
            ' The field is assigned before the read. If ReadConnectionModelProperties throws,
            ' TrimmedConnection still holds the new object, and only the transaction is aborted.
            TrimmedConnection = New HyDrawSystem.Connection
            obFunc.ReadConnectionModelProperties(acTrans, acEnt1, TrimmedConnection)
            obFunc = Nothing
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless SaveTrimmedConnectionProperties has filled TrimmedConnection, so the two
    ''' must run in that order. Its transaction comes from the active document.
    ''' </summary>
    Private Sub AddPropertiesToTrimmedConnections(TrimmedConID As ObjectId)

        If TrimmedConnection Is Nothing = False Then
            Dim ResMan As New VestLocalization.ResManager
            Dim ActiveDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim acTrans As Transaction = ActiveDoc.Database.TransactionManager.StartTransaction()
            Try
                Dim acTrimmedPoly = CType(acTrans.GetObject(TrimmedConID, OpenMode.ForRead), Polyline)
                Dim obFunc As New ConnectionProperties(ActiveDoc)
                If ObjSetting Is Nothing Then ObjSetting = New Settings()
                Dim ObjSettings As Settings = Me.ObjSetting
                ' With resulting pieces, each piece gets the saved properties. With no pieces,
                ' only the display texts of the trimmed polyline are repositioned.
                If TrimmedOrBreakedConnLines.Count > 0 Then
                    For Each botrimmedPolyLine As Polyline In TrimmedOrBreakedConnLines
                        ' Pieces that already have an extension dictionary are left unchanged.
                        ' Only pieces without one receive the saved data.
                        If botrimmedPolyLine.ExtensionDictionary.IsNull Then
                            ' Re-opening the piece by its ObjectId ties it to acTrans, so the
                            ' xrecord and display writes below go through this transaction.
                            botrimmedPolyLine = CType(acTrans.GetObject(botrimmedPolyLine.ObjectId, OpenMode.ForRead), Polyline)
                            Dim ConnectionName As String = ""
                            Try
                                ' Each property is looked up first by its localized name from
                                ' ResManager, then by the English key. If neither exists, the
                                ' value stays empty. If the lookup throws, the Catch tries the
                                ' English key directly, and a second failure there aborts the
                                ' whole transaction.
                                If TrimmedConnection.InternalProperties.PropertyExists(ResMan.GetString("Connection")) Then
                                    ConnectionName = TrimmedConnection.InternalProperties.GetPropertyByName(ResMan.GetString("Connection")).Value
                                ElseIf TrimmedConnection.InternalProperties.PropertyExists("Connection") Then
                                    ConnectionName = TrimmedConnection.InternalProperties.GetPropertyByName("Connection").Value
                                End If
                            Catch ex As Exception
                                ConnectionName = TrimmedConnection.InternalProperties.GetPropertyByName("Connection").Value
                            End Try
                            Dim InternalName As String = ""
                            Try
                                If TrimmedConnection.InternalProperties.PropertyExists(ResMan.GetString("InternalName")) Then
                                    InternalName = TrimmedConnection.InternalProperties.GetPropertyByName(ResMan.GetString("InternalName")).Value
                                ElseIf TrimmedConnection.InternalProperties.PropertyExists("InternalName") Then
                                    InternalName = TrimmedConnection.InternalProperties.GetPropertyByName("InternalName").Value
                                End If
                            Catch ex As Exception
                                InternalName = TrimmedConnection.InternalProperties.GetPropertyByName("Internal Name").Value
                            End Try
                            Dim ConnectionApp As String = ""
                            Try
                                If TrimmedConnection.InternalProperties.PropertyExists(ResMan.GetString("Application")) Then
                                    ConnectionApp = TrimmedConnection.InternalProperties.GetPropertyByName(ResMan.GetString("Application")).Value
                                ElseIf TrimmedConnection.InternalProperties.PropertyExists("Application") Then
                                    ConnectionApp = TrimmedConnection.InternalProperties.GetPropertyByName("Application").Value
                                End If
                            Catch ex As Exception
                                ConnectionApp = TrimmedConnection.InternalProperties.GetPropertyByName("Application").Value
                            End Try
                            Dim ConnectorPort As String = ""
                            Try
                                If TrimmedConnection.InternalProperties.PropertyExists(ResMan.GetString("Connector")) Then
                                    ConnectorPort = TrimmedConnection.InternalProperties.GetPropertyByName(ResMan.GetString("Connector")).Value
                                ElseIf TrimmedConnection.InternalProperties.PropertyExists("Connector") Then
                                    ConnectorPort = TrimmedConnection.InternalProperties.GetPropertyByName("Connector").Value
                                End If
                            Catch ex As Exception
                                ConnectorPort = TrimmedConnection.InternalProperties.GetPropertyByName("Connector").Value
                            End Try
                            ' The utility settings are read from the document once and cached in
                            ' the field for later pieces and calls.
                            If ObjSettingsutility Is Nothing Then ObjSettingsutility = CUtility.ReadData(Me.acDocument)

                            ' The saved names, model data and design data are serialised to XML
                            ' with the drawing unit. The result is turned into a result buffer
                            ' under the VESTHyDraw application name and stored on the piece as
                            ' xrecord data.
                            Dim XDataString As String = obFunc.GetXmlString(ConnectionName, InternalName, ConnectionApp, TrimmedConnection.ModelData, TrimmedConnection.DesignData, ObjSettings.DrawingUnit, ConnectorPort, "", "Pressure")
                            Dim acResBuff As ResultBuffer = PublicFunctions.GetBufferFromString(XDataString, "VESTHyDraw")

                            ' Add the Resultbuffer to extended data
                            ConnectionProperties.AddXRecordData(acTrans, botrimmedPolyLine, acResBuff)
                            ' Copies the label and display settings from the trimmed polyline to
                            ' the piece. Then the piece is registered with the active system.
                            CopyDisplayPropertiesAndLabel(acTrans, TrimmedConID, botrimmedPolyLine, obFunc)
                            HyDrawObjectsManager.UpdateActiveHyDrawSystem(botrimmedPolyLine.ObjectId, Nothing, Nothing)
                        End If
                    Next
                Else
                    obFunc.UpdateLocationOfOtherDisplayTextAfterTrim(acTrimmedPoly, acTrans)
                End If


                obFunc = Nothing
                acTrans.Commit()
            Catch ex As Exception
                ' A failure on any piece aborts the transaction, so no piece keeps the copied
                ' properties.
                acTrans.Abort()
            Finally
                acTrans.Dispose()
            End Try
            ' Cleared even after an abort, so a saved snapshot is applied at most once. A later
            ' call then does nothing until properties are saved again.
            TrimmedConnection = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Detaches any display-text handles the piece inherited, so it does not share texts with the
    ''' source polyline. It then copies the ItemID label and the display properties from the source.
    ''' </summary>
    Private Sub CopyDisplayPropertiesAndLabel(acTrans As Transaction, TrimmedConID As ObjectId, acPLine As Polyline, oConnection As ConnectionProperties)

        oConnection.RemoveAllDisplayTextHandlesFromLine(acPLine)

        Dim acTrimmedPoly = CType(acTrans.GetObject(TrimmedConID, OpenMode.ForRead), Polyline)

        ' The source's ItemID is written to the piece's internal properties and shown as its
        ' label.
        Dim labelValue As String = oConnection.GetPropValue(acTrans, acTrimmedPoly, "ItemID", "InternalProperties")
        Dim labelProperty As PropertySpec = New PropertySpec("ItemID", "Label", labelValue)
        oConnection.UpadateInternalPropertyValue(acPLine, labelProperty)
        oConnection.ShowLabelValue(acPLine.ObjectId, labelValue)

        'copy dispaly properties
        Try
            ' The display properties, the piece's display text and the copy of the visibility
            ' xdata sit in one Try. If any step fails, for example a handle that does not resolve,
            ' the rest of that block is skipped silently. The show and reposition calls after it
            ' still run.
            Dim oResbuffer As ResultBuffer = oConnection.ReadDisplayPropertiesAsResultBuffer(acTrimmedPoly)
            oConnection.SaveDisplayProperties(acPLine, oResbuffer)
            'copy displaytext visiblilty xdata
            Dim obDispTextHand As String = PublicFunctions.GetDisplayTextHandle(acPLine)
            Dim obDispText As MText = CType(acTrans.GetObject(PublicFunctions.GetObjectIDFromHandle(obDispTextHand), OpenMode.ForRead), MText)
            obDispTextHand = PublicFunctions.GetDisplayTextHandle(acTrimmedPoly)
            Dim TrimmedobDispText As MText = CType(acTrans.GetObject(PublicFunctions.GetObjectIDFromHandle(obDispTextHand), OpenMode.ForRead), MText)
            obDispText.UpgradeOpen()
            ' Only the xdata under the visibility application name is copied from the source's
            ' display text onto the piece's display text.
            obDispText.XData = TrimmedobDispText.GetXDataForApplication("HyDrawConTextVisible")
        Catch ex As Exception

        End Try

        oConnection.ShowHideDisplayText(acPLine, "", True)
        ' The source polyline's remaining display texts are repositioned to suit its trimmed
        ' shape.
        oConnection.UpdateLocationOfOtherDisplayTextAfterTrim(acTrimmedPoly, acTrans)
    End Sub
    ''' <summary>
    ''' Runs when a command fails or is cancelled in this document. It returns early when there is
    ''' no document or it is not active, so inactive documents are left alone.
    ''' </summary>
    Private Sub CommandFailedOrCanceledHandler(sender As Object, e As CommandEventArgs)
        If acDocument Is Nothing Then Return
        If (acDocument.IsActive) = False Then Return
        ' Clears the active-command flag and reattaches object handlers before either branch runs.
        IsCommandActive = False
        ReattachObjectHandlers(e.GlobalCommandName)
        ' Command names are compared in upper case, so SaveConnectionCommands must hold upper-case
        ' names to match. "U" is excluded from this branch, and the ElseIf does not match it
        ' either, so for "U" nothing more is done.
        If SaveConnectionCommands.Contains(e.GlobalCommandName.ToUpperInvariant) And e.GlobalCommandName.ToUpperInvariant() <> "U" Then
            ' ObjectErasedHandler is detached while the saved connection data is cleared, so any
            ' erasure made during the clearing does not reach it. PushDbmod and PopDbmod keep the
            ' clearing from changing the drawing's modified state.
            RemoveHandler Me.acDocument.Database.ObjectErased, AddressOf ObjectErasedHandler
            acDocument.PushDbmod()
            PerDocConnections(Me.acDocument).ClearSavedConnectionData()
            acDocument.PopDbmod()
            AddHandler Me.acDocument.Database.ObjectErased, AddressOf ObjectErasedHandler
        ElseIf e.GlobalCommandName.ToUpperInvariant() = "COPY" Or e.GlobalCommandName.ToUpperInvariant() = "_COPY" Or e.GlobalCommandName.ToUpperInvariant() = "TRIM" Or e.GlobalCommandName.ToUpperInvariant() = "BREAK" Or e.GlobalCommandName.ToUpperInvariant() = "BREAKATPOINT" Or e.GlobalCommandName.ToUpperInvariant() = "_BREAKATPOINT" Then
            CommandEndedHandler(sender, e)
        End If
    End Sub
End Class
