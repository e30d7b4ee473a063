' Keeps the MText display text attached to a connection polyline in step with that line's
' properties. Most methods find the text through the handle stored on the line
' (GetDisplayTextHandle, then GetObjectIDFromHandle) and act on it only if the text's own stored
' line handle matches the line. They then change its visibility, value or height xdata and rebuild
' its contents. In reference edit mode, the stored-handle lookup is replaced by a scan of model
' space for MText carrying "HyDrawConTextVisible" or "OtherDisplayText" xdata. Each method runs in
' its own transaction, commits on success and aborts on any exception, sharing the acDocument
' field.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports HyDrawCAD2024_Utility.CUtility
Imports HyDrawCAD_DataInterface.cObjects
Imports HyDrawCAD_ObjectsManager.HyDrawObjectsManager
Imports VestLocalization.clsLocalization
Imports HyDrawCAD2024_LicenseCheck
Imports Autodesk.AutoCAD.Internal
Imports System.Linq

Partial Public Class ConnectionProperties

#Region " Set and Read XData "

    ''' <summary>
    ''' Tags an MText with "DisplayTextModified" xdata. The application name is registered first,
    ''' but only when the text has no xdata under that name yet, because xdata can only be attached
    ''' under a registered name. Setting XData replaces whatever the text held for that name, and
    ''' any exception is swallowed, leaving the text as it was.
    ''' </summary>
    Sub InsertTextModifiedXData(ByVal TextEnt As MText, ByVal acTrans As Transaction)

        Dim rbXData As ResultBuffer
        Try

            rbXData = TextEnt.GetXDataForApplication("DisplayTextModified")

            If rbXData Is Nothing Then

                ' Check whether the registered applicaton name, "DisplayTextModified" is in the registered application table, and if not, add it.
                Dim acRegAppTable As RegAppTable
                ' Opened for write because a new record may have to be added to the table.
                acRegAppTable = acTrans.GetObject(acDocument.Database.RegAppTableId, OpenMode.ForWrite)

                ' The record is added only when the name is missing, so each name appears in the
                ' table once.
                If acRegAppTable.Has("DisplayTextModified") = False Then
                    Dim acRegAppTblRec As New RegAppTableRecord
                    acRegAppTblRec.Name = "DisplayTextModified"
                    acRegAppTable.Add(acRegAppTblRec)
                    ' Registering the new record with the transaction makes it commit or roll back
                    ' together with the caller's other changes.
                    acTrans.AddNewlyCreatedDBObject(acRegAppTblRec, True)
                End If
                ' Returned to read-only once any addition is done, since nothing further is
                ' written to the table.
                acRegAppTable.DowngradeOpen()

            End If

            ' Define the xdata as a result buffer - allowing us to specify the values of each item as both a type and a value pair.
            rbXData = New ResultBuffer
            ' The application-name code must come first in the buffer; it binds the values that
            ' follow to the registered name.
            rbXData.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "DisplayTextModified"))
            rbXData.Add(New TypedValue(CInt(DxfCode.ExtendedDataReal), True))

            ' Add the xdata to the MText entity
            If TextEnt.IsWriteEnabled Then
                TextEnt.XData = rbXData
            Else
                TextEnt.UpgradeOpen()
                TextEnt.XData = rbXData
                TextEnt.DowngradeOpen()
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Reads the entity's "ComponentHandleStr" xdata and returns the text of the first SymbolID
    ''' element found in a binary chunk that decodes to XML. A chunk that fails to parse or lacks
    ''' the element raises inside the Try, and the loop moves on to the next value. Returns an empty
    ''' string when nothing matches. The return type is undeclared, so callers wrap the result in
    ''' CStr.
    ''' </summary>
    Public Function oEntOriginalHandle(ByVal oEnt As Entity)
        Dim rbXData As ResultBuffer
        rbXData = oEnt.GetXDataForApplication("ComponentHandleStr")
        If rbXData IsNot Nothing Then
            Dim oRbeSub As ResultBufferEnumerator = rbXData.GetEnumerator
            While oRbeSub.MoveNext
                Dim oXData As TypedValue = oRbeSub.Current
                Try
                    If oXData.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                        Dim sString As String = ByteArrayToStr(CType(oXData.Value, Byte()))
                        Dim oSDoc As Xml.Linq.XDocument = Nothing
                        oSDoc = Xml.Linq.XDocument.Parse(sString)
                        Return oSDoc.Descendants("SymbolID")(0).Value
                    End If
                Catch ex As Exception
                End Try
            End While
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Decodes the bytes as UTF-8. This encoder does not throw on invalid byte sequences; it
    ''' replaces them with the Unicode replacement character.
    ''' </summary>
    Public Function ByteArrayToStr(ByVal dBytes() As Byte) As String
        Dim UTF8 As New System.Text.UTF8Encoding()
        Dim strRet As String
        strRet = UTF8.GetString(dBytes)
        Return strRet
    End Function

#End Region

#Region " Show Hide DisplayText "

    ''' <summary>
    ''' The line itself is processed first, then any copy that FindMatchingHandle reports. The copy
    ''' is handled only when its ObjectId is not null, and only then is UpdateActiveHyDrawSystem
    ''' called for it.
    ''' </summary>
    Public Sub ShowHideDisplayText(ByVal Conline As Polyline, ByVal OInternalName As String, ByVal Visible As Boolean)
        ShowHideDisplayTextCopy(Conline, OInternalName, Visible)
        Dim CopyLine As Polyline = FindMatchingHandle(Conline.ObjectId)
        If Not CopyLine.ObjectId.IsNull Then
            ShowHideDisplayTextCopy(CopyLine, OInternalName, Visible)
            UpdateActiveHyDrawSystem(CopyLine.ObjectId, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Sets whether the property named by OInternalName shows in the line's display text. When the
    ''' text exists and points back to this line, its visibility xdata is changed and its contents
    ''' are rebuilt. When the text is missing or erased and Visible is True,
    ''' AddorReplaceOldDisplayProperty is asked to create it. Hiding a property on a line that has
    ''' no text does nothing.
    ''' </summary>
    Public Sub ShowHideDisplayTextCopy(ByVal Conline As Polyline, ByVal OInternalName As String, ByVal Visible As Boolean)
        Dim sHandle As String = String.Empty
        Using acTrans = acDocument.Database.TransactionManager.StartTransaction
            Try

                sHandle = GetDisplayTextHandle(Conline)
                Dim TxtObjId As ObjectId = GetObjectIDFromHandle(sHandle)

                If Not TxtObjId.IsNull And Not TxtObjId.IsErased Then

                    Dim acEnt As DBObject = acTrans.GetObject(TxtObjId, OpenMode.ForRead)

                    If TypeOf acEnt Is MText Then

                        Dim oText As MText = acEnt
                        ' IsExplodedCon is called on every text found, before the ownership
                        ' comparison below.
                        IsExplodedCon(oText, Conline, acTrans)
                        Dim oTxtLineHandle As String = GetLineHandleOfDisplayText(oText)

                        'If Comparing the handle, then only add the texts
                        If oTxtLineHandle = Conline.Handle.Value.ToString Then

                            UpdateVisibilityXDataInDisplayText(oText, OInternalName, Visible, acTrans)
                            ' RefreshDisplayText starts its own transaction nested inside this
                            ' one, so its changes become final only when this outer transaction
                            ' commits.
                            RefreshDisplayText(Conline.ObjectId)

                        End If

                        oText.Dispose()

                    End If

                Else

                    If Visible Then
                        AddorReplaceOldDisplayProperty(Conline, OInternalName, Visible, acTrans, Nothing, Nothing)
                    End If

                End If

                acTrans.Commit()

            Catch ex As Exception
                ' Aborting rolls back the xdata change and any nested refresh together.
                acTrans.Abort()
            End Try
        End Using

    End Sub

#End Region

#Region " AddBlankDisplayText "

    ''' <summary>
    ''' Works like ShowHideDisplayTextCopy but does not rebuild the text's contents. When no text
    ''' exists and Visible is True, it creates a blank MText at the configured DisplayTextSize and
    ''' records that text's handle on the line. Settings are read from the document once and then
    ''' cached in ObjSettingsutility.
    ''' </summary>
    Public Sub AddBlankDisplayText(ByVal Conline As Polyline, ByVal OInternalName As String, ByVal Visible As Boolean)
        ' Settings are loaded only on first use and reused on later calls.
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        Dim oTextHeight As Double = ObjSettingsutility.DisplayTextSize
        Dim sHandle As String = String.Empty

        Using acTrans = acDocument.Database.TransactionManager.StartTransaction
            Try

                sHandle = GetDisplayTextHandle(Conline)
                Dim TxtObjId As ObjectId = GetObjectIDFromHandle(sHandle)


                If Not TxtObjId.IsNull And Not TxtObjId.IsErased Then

                    Dim acEnt As DBObject = acTrans.GetObject(TxtObjId, OpenMode.ForRead)

                    If TypeOf acEnt Is MText Then

                        Dim oText As MText = acEnt
                        IsExplodedCon(oText, Conline, acTrans)
                        Dim oTxtLineHandle As String = GetLineHandleOfDisplayText(oText)

                        'If Comaparing the handle, then only add the texts
                        If oTxtLineHandle = Conline.Handle.Value.ToString Then
                            UpdateVisibilityXDataInDisplayText(oText, OInternalName, Visible, acTrans)
                        End If

                        oText.Dispose()

                    End If

                ElseIf Visible Then
                    ' An empty value makes the new text start blank. The returned handle is stored
                    ' on the line so later calls through GetDisplayTextHandle can find this text.
                    sHandle = AddConnDisplayText(acTrans, Conline, OInternalName, "", oTextHeight, Visible)
                    AddDisplayTextHandle(Conline, sHandle)
                End If

                acTrans.Commit()

            Catch ex As Exception
                acTrans.Abort()

            End Try
        End Using

    End Sub

#End Region

#Region "  UpdateDisplayText "

    ''' <summary>
    ''' Update the value for the DisplayText
    ''' </summary>
    ''' <param name="Conline">Active Connection Line</param>
    ''' <param name="InternalName">Property name by which need to update the Display Text</param>
    ''' <param name="oValue">Property value by which need to update the Display Text</param>
    ''' <remarks></remarks>
    Public Sub UpdateDisplayText(ByVal Conline As Polyline, ByVal InternalName As String, ByVal oValue As String)
        ' Same pattern as ShowHideDisplayText: the line is updated first, then its copy when one
        ' with a non-null id is found.
        UpdateDisplayTextCopy(Conline, InternalName, oValue)
        Dim CopyLine As Polyline = FindMatchingHandle(Conline.ObjectId)
        If Not CopyLine.ObjectId.IsNull Then
            UpdateDisplayTextCopy(CopyLine, InternalName, oValue)
            UpdateActiveHyDrawSystem(CopyLine.ObjectId, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Writes oValue into the display-text xdata for the property InternalName and rebuilds the
    ''' contents. Unlike the visibility path, nothing is created when the text is missing. The inner
    ''' Try swallows lookup and update errors so that the outer transaction still commits.
    ''' </summary>
    Public Sub UpdateDisplayTextCopy(ByVal Conline As Polyline, ByVal InternalName As String, ByVal oValue As String)

        ' In reference edit mode the handle-based lookup is skipped, and UpdateDisplayTextNew
        ' scans model space instead.
        If IsRefEditMode(acDocument) Then
            UpdateDisplayTextNew(Conline, InternalName, oValue)
            Exit Sub
        End If

        Using acTrans = acDocument.Database.TransactionManager.StartTransaction
            Try
                Dim sHandle As String = GetDisplayTextHandle(Conline)

                Dim TxtObjId As ObjectId = GetObjectIDFromHandle(sHandle)

                If Not TxtObjId.IsNull And Not TxtObjId.IsErased Then
                    Try
                        Dim acEnt As DBObject = acTrans.GetObject(TxtObjId, OpenMode.ForRead)
                        If TypeOf acEnt Is MText Then

                            Dim oText As MText = acEnt
                            IsExplodedCon(oText, Conline, acTrans)
                            Dim oTxtLineHandle As String = GetLineHandleOfDisplayText(oText)

                            ' The text is changed only when it belongs to this line, using the
                            ' same decimal handle comparison as in ShowHideDisplayTextCopy.
                            If oTxtLineHandle = Conline.Handle.Value.ToString Then
                                UpdateValueXDataInDisplayText(oText, InternalName, oValue, acTrans, False)
                                RefreshDisplayText(Conline.ObjectId)
                            End If

                            oText.Dispose()

                        End If

                    Catch ex As Exception

                    End Try
                End If

                acTrans.Commit()

            Catch ex As Exception
                acTrans.Abort()

            End Try
        End Using

    End Sub

    Public Function GetLineHandleOfDispText(ByVal oText As MText) As String
        Return GetLineHandleOfDisplayText(oText)
    End Function

    ''' <summary>
    ''' Opens the text for read in the caller's transaction. If the id is not an MText, the implicit
    ''' cast throws InvalidCastException.
    ''' </summary>
    Public Function GetLineHandleOfDispText(ByVal oTextObjid As ObjectId, ByVal actrans As Transaction) As String
        Dim oText As MText = actrans.GetObject(oTextObjid, OpenMode.ForRead)
        Return GetLineHandleOfDisplayText(oText)
    End Function

    Public Function GetLineHandleOfDispTextOLD(ByVal oText As DBText) As String
        Return GetLineHandleOfDisplayTextOLD(oText)
    End Function

    ''' <summary>
    ''' Rebuilds the line's display text from GetRefreshedPropValueString. Non-blank content gets a
    ''' background fill mask, and UpdateOtherDisplayText is then run with the line. The two optional
    ''' data arguments are used only when the text is missing, in which case they are passed to
    ''' AddorReplaceOldDisplayProperty.
    ''' </summary>
    Public Sub RefreshDisplayText(ByVal ConlineObjID As ObjectId, Optional HyDrawData As HyDrawCAD_DataInterface.HyDrawGenData = Nothing, Optional oHyDrwDataIntrfc As HyDrawCAD_DataInterface.ConnectionLineData = Nothing)
        ' Reference edit mode uses the model-space scan in place of the handle lookup.
        If IsRefEditMode(acDocument) Then
            RefreshDisplayTextInRefEdit(ConlineObjID)
            Exit Sub
        End If

        Using acTrans = acDocument.Database.TransactionManager.StartTransaction
            Try
                Dim oLine As Polyline = acTrans.GetObject(ConlineObjID, OpenMode.ForRead)
                Dim sHandle As String = GetDisplayTextHandle(oLine)

                Dim TxtObjId As ObjectId = GetObjectIDFromHandle(sHandle)
                Dim dispTextValue As String = String.Empty

                If Not TxtObjId.IsNull And Not TxtObjId.IsErased Then
                    Try
                        Dim acEnt As DBObject = acTrans.GetObject(TxtObjId, OpenMode.ForRead)

                        If TypeOf acEnt Is MText Then

                            Dim oText As MText = acEnt
                            IsExplodedCon(oText, oLine, acTrans)
                            Dim oTxtLineHandle As String = GetLineHandleOfDisplayText(oText)

                            If oTxtLineHandle = oLine.Handle.Value.ToString Then
                                ' The text was opened for read, so it must be upgraded before its
                                ' contents are written and downgraded after.
                                oText.UpgradeOpen()
                                dispTextValue = GetRefreshedPropValueString(oLine, oText, acTrans)
                                oText.Contents = dispTextValue
                                ' Trim makes whitespace-only content count as blank; "  " becomes
                                ' "", and the background settings are then left exactly as they
                                ' were.
                                If dispTextValue.Trim = "" Then
                                Else
                                    oText.UseBackgroundColor = True
                                    oText.BackgroundFill = True
                                    oText.BackgroundScaleFactor = 1.1
                                End If
                                ' Runs after the contents change, with the text still open for
                                ' write.
                                UpdateOtherDisplayText(oText, oLine)
                                oText.DowngradeOpen()
                            End If

                            oText.Dispose()

                        End If

                    Catch ex As Exception

                    End Try

                Else

                    ' No text is linked to the line, so an empty property name and False are
                    ' passed along with any supplied data, and AddorReplaceOldDisplayProperty
                    ' builds the text.
                    AddorReplaceOldDisplayProperty(oLine, "", False, acTrans, HyDrawData, oHyDrwDataIntrfc)

                End If


                acTrans.Commit()

            Catch ex As Exception
                acTrans.Abort()

            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Reference-edit refresh. Model space is scanned, and MText with "HyDrawConTextVisible" xdata
    ''' goes into VisiColl. Other MText with "OtherDisplayText" xdata goes into OtherColl, so a text
    ''' with both lands only in VisiColl. Each visible text owned by the line, whether through its
    ''' current handle or its SymbolID, has its contents refreshed. Each non-matching text triggers
    ''' AddorReplaceOldDisplayProperty, so that call can run several times; if there are no visible
    ''' texts at all, it runs once.
    ''' </summary>
    Public Sub RefreshDisplayTextInRefEdit(ByVal ConlineObjID As ObjectId)
        Dim VisiColl As New ObjectIdCollection
        Dim OtherColl As New ObjectIdCollection
        ' AutoCAD requires a document lock for database writes made outside a command; this lock
        ' covers the whole scan and every update that follows it.
        Using acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
                Try
                    Dim oLine As Polyline = acTrans.GetObject(ConlineObjID, OpenMode.ForRead)
                    Dim acBlkTbl As BlockTable = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)    '取得圖庫表
                    Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)  '開啟圖庫的模型空間
                    Dim acEntBlkTblRec As BlockTableRecordEnumerator = acBlkTblRec.GetEnumerator
                    Do While (acEntBlkTblRec.MoveNext)
                        Dim acEnt As Entity = acTrans.GetObject(acEntBlkTblRec.Current, OpenMode.ForRead)
                        If TypeOf acEnt Is MText Then
                            Dim oText As MText = acEnt
                            Dim AppRBtex As ResultBuffer
                            Dim AppRBval As ResultBuffer
                            AppRBtex = oText.GetXDataForApplication("HyDrawConTextVisible")
                            If AppRBtex IsNot Nothing Then
                                VisiColl.Add(oText.ObjectId)
                            Else
                                AppRBval = oText.GetXDataForApplication("OtherDisplayText")
                                If AppRBval IsNot Nothing Then OtherColl.Add(oText.ObjectId)
                            End If
                        End If
                    Loop
                    If VisiColl.Count > 0 Then
                        For Each ObjID In VisiColl
                            Dim oTextObjid As ObjectId = ObjID
                            Dim oText As MText = acTrans.GetObject(oTextObjid, OpenMode.ForRead)
                            If Not oTextObjid.IsNull And Not oTextObjid.IsErased Then
                                Dim oTxtLineHandle As String = GetLineHandleOfDisplayText(oText)
                                'This is fixing the follow problem:
                                'Copy the Connection line with texts and paste to another file or when applying the RevInsert
                                If oTxtLineHandle = CStr(oEntOriginalHandle(oLine)) Or oTxtLineHandle = oLine.Handle.Value.ToString Then
                                    ' OtherColl is passed along so the refresh can update the
                                    ' other texts collected during the scan.
                                    RefreshDisplayTextValueInRefEdit(oLine, oText, OtherColl)
                                Else
                                    'Not need to delete text. If not then there might be some other issue. Like all the texts might get delete for the conline
                                    AddorReplaceOldDisplayProperty(oLine, "", False, acTrans, Nothing, Nothing)
                                End If
                            Else
                                AddorReplaceOldDisplayProperty(oLine, "", False, acTrans, Nothing, Nothing)
                            End If
                        Next
                    Else
                        AddorReplaceOldDisplayProperty(oLine, "", False, acTrans, Nothing, Nothing)
                    End If
                    acTrans.Commit()
                Catch ex As Exception
                    acTrans.Abort()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Refreshes a text that was opened by the caller's transaction, wrapping the change in a new
    ''' nested transaction. The contents are rebuilt and the collected other texts are updated.
    ''' Unlike RefreshDisplayText, no background fill is set here. Errors in the update are
    ''' swallowed, so the nested transaction still commits.
    ''' </summary>
    Public Sub RefreshDisplayTextValueInRefEdit(ByVal Conline As Polyline, ByVal Text As MText, ByVal OtherTextCol As ObjectIdCollection)
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
            Try
                Dim dispTextValue As String = String.Empty

                Try
                    Dim oTxtLineHandle As String = GetLineHandleOfDisplayText(Text)
                    ' The text arrives open for read, so it is upgraded for the content change and
                    ' downgraded afterwards.
                    Text.UpgradeOpen()
                    dispTextValue = GetRefreshedPropValueString(Conline, Text, acTrans)
                    Text.Contents = dispTextValue
                    UpdateOtherDisplayTextInRefEdit(Text, OtherTextCol)
                    Text.DowngradeOpen()
                    Text.Dispose()
                Catch ex As Exception

                End Try
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same model-space scan as RefreshDisplayTextInRefEdit, but writes the value xdata
    ''' into each matching text before refreshing it. Texts that belong to another line are skipped
    ''' here rather than triggering AddorReplaceOldDisplayProperty.
    ''' </summary>
    Public Sub UpdateDisplayTextNew(ByVal Conline As Polyline, ByVal InternalName As String, ByVal oValue As String)
        Dim VisiColl As New ObjectIdCollection
        Dim OtherColl As New ObjectIdCollection
        Using acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
                Try
                    Dim acBlkTbl As BlockTable = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)    '取得圖庫表
                    Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)  '開啟圖庫的模型空間
                    Dim acEntBlkTblRec As BlockTableRecordEnumerator = acBlkTblRec.GetEnumerator
                    Do While (acEntBlkTblRec.MoveNext)
                        Dim acEnt As Entity = acTrans.GetObject(acEntBlkTblRec.Current, OpenMode.ForRead)
                        If TypeOf acEnt Is MText Then
                            Dim oText As MText = acEnt
                            Dim AppRBtex As ResultBuffer
                            Dim AppRBval As ResultBuffer
                            AppRBtex = oText.GetXDataForApplication("HyDrawConTextVisible")
                            If AppRBtex IsNot Nothing Then
                                VisiColl.Add(oText.ObjectId)
                            Else
                                AppRBval = oText.GetXDataForApplication("OtherDisplayText")
                                If AppRBval IsNot Nothing Then OtherColl.Add(oText.ObjectId)
                            End If
                        End If
                    Loop
                    If VisiColl.Count > 0 Then
                        For Each ObjID In VisiColl
                            Dim oTextObjid As ObjectId = ObjID
                            Dim oText As MText = acTrans.GetObject(oTextObjid, OpenMode.ForRead)
                            If Not oTextObjid.IsNull And Not oTextObjid.IsErased Then
                                Dim oTxtLineHandle As String = GetLineHandleOfDisplayText(oText)
                                'This is fixing the follow problem:
                                'Copy the Connection line with texts and paste to another file or when applying the RevInsert
                                If oTxtLineHandle = CStr(oEntOriginalHandle(Conline)) Or oTxtLineHandle = Conline.Handle.Value.ToString Then
                                    UpdateValueXDataInDisplayText(oText, InternalName, oValue, acTrans, False)
                                    RefreshDisplayTextValueInRefEdit(Conline, oText, OtherColl)
                                End If
                            Else
                                AddorReplaceOldDisplayProperty(Conline, "", False, acTrans, Nothing, Nothing)
                            End If
                        Next
                    Else
                        ' No text in model space carries visibility xdata, so the line's display
                        ' text is created or replaced.
                        AddorReplaceOldDisplayProperty(Conline, "", False, acTrans, Nothing, Nothing)
                    End If
                    acTrans.Commit()
                Catch ex As Exception
                    acTrans.Abort()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Stores a new height for the property InternalName and redraws the text through
    ''' RefreshDisplayTextFromXData, not RefreshDisplayText. The height update takes no transaction
    ''' argument. When the text is missing or erased, AddorReplaceOldDisplayProperty is called with
    ''' an empty name and False.
    ''' </summary>
    Public Sub UpdateDisplayTextHeight(ByVal Conline As Polyline, ByVal InternalName As String, ByVal oHeight As Double)

        Using acTrans = acDocument.Database.TransactionManager.StartTransaction
            Try

                Dim sHandle As String = GetDisplayTextHandle(Conline)

                Dim TxtObjId As ObjectId = GetObjectIDFromHandle(sHandle)

                If Not TxtObjId.IsNull And Not TxtObjId.IsErased Then
                    Dim acEnt As DBObject = acTrans.GetObject(TxtObjId, OpenMode.ForRead)

                    If TypeOf acEnt Is MText Then

                        Dim oText As MText = acEnt
                        IsExplodedCon(oText, Conline, acTrans)
                        Dim oTxtLineHandle As String = GetLineHandleOfDisplayText(oText)

                        ' Only a text whose stored line handle equals this line's decimal handle
                        ' value is given the new height.
                        If oTxtLineHandle = Conline.Handle.Value.ToString Then

                            UpdateHeightXDataInDisplayText(oText, InternalName, oHeight)
                            RefreshDisplayTextFromXData(Conline.ObjectId)

                        End If

                        oText.Dispose()

                    End If
                Else
                    AddorReplaceOldDisplayProperty(Conline, "", False, acTrans, Nothing, Nothing)
                End If

                acTrans.Commit()

            Catch ex As Exception
                acTrans.Abort()

            End Try
        End Using

    End Sub

#End Region

End Class
