' Builds and refreshes the MText labels that show a connection polyline's properties, and keeps an
' optional second copy of each label on the other side of the line in step with it. A master label
' stores each property's visibility, value and height in xdata and points back to its polyline.
' The copy and the master store each other's handles, and a copy is kept only while that pairing
' is mutual. A refresh reads the master's xdata into formatted contents, writes them, then mirrors
' them onto the copy, or creates a copy when the settings ask for text on both sides. Show/hide
' scans model space for masters and copies, and falls back to converting older single-line text
' labels when no matching master is updated.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Application

Imports ObdeVex.ConnectionPropertiesClass

Imports VestCalculations
Imports HyDrawCAD_DataInterface
Imports HyDrawCAD2024_LicenseCheck
Imports HyDrawCAD_ObjectsManager.HyDrawObjectsManager
Imports HyDrawSystem
Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_CommonFunctions
Imports HyDrawCAD_2024_JumpingRefrence.JumpingRef

Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_Jumper_2024
Imports System.Collections.ObjectModel
Imports HyDrawCAD2024_InsertSymbol
Imports HyDrawCAD2024_InsertSymbol.InsertSymbol_Command

Partial Public Class ConnectionProperties

#Region "Display Text"
    ''' <summary>
    ''' Builds label contents from live property values: the item ID first, then each property whose
    ''' visibility xdata is set, joined with "-". Each value gets an MText height override whose
    ''' factor is the stored height divided by the configured display text size. For example, a
    ''' stored height of 5 with a text size of 2.5 gives "{\H2x;...}".
    ''' </summary>
    Private Function GetRefreshedPropValueString(ByVal conline As Polyline, ByVal Text As MText, ByVal acTrans As Transaction) As String
        Dim PropvalStr As String = String.Empty
        Dim bIsVisible As Boolean = False
        Dim OSymbolPropItems As New DisplayProperties
        Dim dblXDataTextHt As Double = 0
        ' Settings are read once and cached in the shared field, so later calls reuse them.
        If ObjSettingsutility Is Nothing Then
            ObjSettingsutility = CUtility.ReadData(acDocument)
        End If
        Dim dblTextSize As Double = ObjSettingsutility.DisplayTextSize
        OSymbolPropItems = ReadDisplayProperties(conline)
        Dim strItemID As String = String.Empty
        strItemID = GetPropValue(acTrans, conline, "ItemID", "InternalProperties")
        dblXDataTextHt = ReadHeightXDataFromDisplayText(Text, conline, ObjSettingsutility, "ItemID")
        If strItemID <> "" Then
            ' The item ID is wrapped whenever it is non-empty, even when no height is stored.
            ' Property values below are wrapped only for a non-zero height.
            strItemID = "{\H" & (dblXDataTextHt / dblTextSize).ToString(System.Globalization.CultureInfo.InvariantCulture) & "x;" & strItemID & "}"
        End If
        Dim TextString As String = strItemID
        For i = 0 To OSymbolPropItems.Count - 1

            bIsVisible = ReadVisibilityXDataFromDisplayText(Text, OSymbolPropItems(i).InternalName)
            If bIsVisible Then
                PropvalStr = GetConnectionDisplayPropertyVal(conline.ObjectId, OSymbolPropItems(i).InternalName, Nothing)
                dblXDataTextHt = ReadHeightXDataFromDisplayText(Text, conline, ObjSettingsutility, OSymbolPropItems(i).InternalName)
                ' An empty live value falls back to the value last saved in the label's xdata, so
                ' a property that can't be read now keeps its previous text.
                If PropvalStr = "" Then
                    PropvalStr = ReadValueXDataFromDisplayText(Text, OSymbolPropItems(i).InternalName)
                End If

                ' The value is written back before it is wrapped in formatting, so the xdata keeps
                ' the plain value that the xdata-only refresh later reads.
                UpdateValueXDataInDisplayText(Text, OSymbolPropItems(i).InternalName, PropvalStr, acTrans, True)
                If dblXDataTextHt <> 0 Then
                    If PropvalStr <> "" Then
                        PropvalStr = "{\H" & (dblXDataTextHt / dblTextSize).ToString(System.Globalization.CultureInfo.InvariantCulture) & "x;" & PropvalStr & "}"
                    End If
                End If
                If PropvalStr <> "" Then
                    ' Empty values are skipped, so, ignoring formatting, item ID A with values B
                    ' and empty yields "A-B" with no trailing separator.
                    If TextString = "" Then TextString = PropvalStr Else TextString = TextString & "-" & PropvalStr
                End If
            End If
        Next
        ' An empty result hides the label instead of leaving an empty object visible; writing the
        ' contents is left to the caller.
        If TextString = "" Then
            Text.Visible = False
        Else
            Text.Visible = True
        End If
        Return TextString
    End Function
    ''' <summary>
    ''' Rebuilds a connection's master label from its xdata alone, then syncs or creates its
    ''' other-side copy. During reference editing the work goes to the RefEdit variant instead.
    ''' </summary>
    Public Sub RefreshDisplayTextFromXData(ByVal ConlineObjID As ObjectId)
        If IsRefEditMode(acDocument) Then
            RefreshDisplayTextInRefEdit(ConlineObjID)
            Exit Sub
        End If
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
            Try
                Dim Conline As Polyline = acTrans.GetObject(ConlineObjID, OpenMode.ForRead)
                Dim DisplayTextHandle As String = GetDisplayTextHandle(Conline)
                ' The label is found through a handle stored on the polyline and resolved to an id
                ' in the current drawing.
                Dim DisplayTextObjID As ObjectId = PublicFunctions.GetObjectIDFromHandle(DisplayTextHandle)
                Dim TextString As String = String.Empty

                ' A connection with no live label is passed to the old-label conversion with an
                ' empty property name. That call only converts existing old text labels and adds
                ' nothing when there are none.
                If DisplayTextObjID.IsNull = False And DisplayTextObjID.IsErased = False Then
                    ' Errors inside this block are swallowed, so the outer transaction still
                    ' commits any edits made before the failure.
                    Try
                        Dim acDBObj As DBObject = acTrans.GetObject(DisplayTextObjID, OpenMode.ForRead)
                        If TypeOf acDBObj Is MText Then
                            Dim Text As MText = acDBObj
                            IsExplodedCon(Text, Conline, acTrans)
                            Dim LineHandle As String = GetLineHandleOfDisplayText(Text)
                            ' The label's stored line handle must name this polyline; a label that
                            ' refers to another polyline is left unchanged.
                            If LineHandle = Conline.Handle.Value.ToString Then
                                Text.UpgradeOpen()
                                TextString = GetRefreshedPropValueStringFromXData(Conline, Text, acTrans)
                                Text.Contents = TextString
                                ' Background fill at a 1.1 scale masks the line behind non-empty
                                ' text. Blank contents keep whatever fill setting the label
                                ' already had.
                                If TextString.Trim <> "" Then
                                    Text.UseBackgroundColor = True
                                    Text.BackgroundFill = True
                                    Text.BackgroundScaleFactor = 1.1
                                End If
                                ' Called while the label is still open for write, so the copy
                                ' receives the contents and visibility just set. It runs its own
                                ' transaction, nested inside this one.
                                UpdateOtherDisplayText(Text, Conline)
                                Text.DowngradeOpen()
                            End If
                            Text.Dispose()
                        End If
                    Catch ex As Exception

                    End Try
                Else
                    AddorReplaceOldDisplayProperty(Conline, "", False, acTrans)

                End If
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Uses the same composition as the live-value version, but every value, visibility flag and
    ''' height comes from the label's own xdata, and nothing is written back. The property list
    ''' comes from the active system's item registered under the polyline's handle when one exists,
    ''' and otherwise from the polyline. Any exception ends the work and returns the string built so
    ''' far, without touching visibility.
    ''' </summary>
    Private Function GetRefreshedPropValueStringFromXData(ByVal conline As Polyline, ByVal Text As MText, ByVal acTrans As Transaction) As String
        Dim TextString As String = ""
        Try
            Dim PropvalStr As String = String.Empty
            Dim bIsVisible As Boolean = False
            Dim OSymbolPropItems As New DisplayProperties
            Dim dblXDataTextHt As Double = 0
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = CUtility.ReadData(acDocument)
            End If
            Dim dblTextSize As Double = ObjSettingsutility.DisplayTextSize
            Dim hyconn As HyDrawSystem.Connection = HyDrawCAD_ObjectsManager.HyDrawObjectsManager.ActiveHydrawSystem.GetItembyID(conline.Handle.Value.ToString)
            If hyconn IsNot Nothing Then
                OSymbolPropItems = hyconn.Symbol.DisplayProperties
            Else
                OSymbolPropItems = ReadDisplayProperties(conline)
            End If
            Dim strItemID As String = String.Empty
            strItemID = GetPropValue(acTrans, conline, "ItemID", "InternalProperties")
            dblXDataTextHt = ReadHeightXDataFromDisplayText(Text, conline, ObjSettingsutility, "ItemID")
            If strItemID <> "" Then
                strItemID = "{\H" & (dblXDataTextHt / dblTextSize).ToString(System.Globalization.CultureInfo.InvariantCulture) & "x;" & strItemID & "}"
            End If
            TextString = strItemID
            For i = 0 To OSymbolPropItems.Count - 1
                ' One xdata read fills the value, visibility and height for the named property
                ' through its arguments.
                ReadXDataFromDisplayText(Text, OSymbolPropItems(i).InternalName, PropvalStr, bIsVisible, dblXDataTextHt)

                If bIsVisible Then
                    If dblXDataTextHt <> 0 Then
                        If PropvalStr <> "" Then
                            PropvalStr = "{\H" & (dblXDataTextHt / dblTextSize).ToString(System.Globalization.CultureInfo.InvariantCulture) & "x;" & PropvalStr & "}"
                        End If
                    End If
                    If PropvalStr <> "" Then
                        If TextString = "" Then TextString = PropvalStr Else TextString = TextString & "-" & PropvalStr
                    End If
                End If
            Next
            ' Same rule as the live version: empty contents hide the label.
            If TextString = "" Then
                Text.Visible = False
            Else
                Text.Visible = True
            End If
        Catch ex As Exception
        End Try
        Return TextString
    End Function
    ''' <summary>
    ''' Returns the partner handle stored on the given label, or an empty string when any step
    ''' fails.
    ''' </summary>
    Public Function GetOtherSideDisplayTextHandle(ByVal oTextObjID As ObjectId) As String
        Dim OtherTextHanlde As String = String.Empty
        Using acTrans As Transaction = acDocument.TransactionManager.StartTransaction()
            Try
                Dim OtherText As MText = acTrans.GetObject(oTextObjID, OpenMode.ForRead)
                OtherTextHanlde = GetOtherDisplayTextHandle(OtherText)
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using
        Return OtherTextHanlde
    End Function
    ''' <summary>
    ''' Mirrors a master label onto its other-side copy. When the copy exists and names this label
    ''' back as its partner, contents, visibility and background are copied. When the stored partner
    ''' is missing or erased, orphan copies are purged first. Then, if two-sided display is on and
    ''' the polyline is long enough, a new copy is made, placed on the other side, and linked to the
    ''' master in both directions.
    ''' </summary>
    Public Sub UpdateOtherDisplayText(ByVal DisplayText As MText, ByVal ConLine As Polyline)
        Dim OtherTextHanlde As String = String.Empty
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
            Try
                OtherTextHanlde = GetOtherDisplayTextHandle(DisplayText)
                Dim OtherTextObjID As ObjectId = PublicFunctions.GetObjectIDFromHandle(OtherTextHanlde)
                ' A live partner that isn't MText, or that names a different master, is left
                ' untouched, and no new copy is made.
                If OtherTextObjID.IsNull = False And OtherTextObjID.IsErased = False Then
                    Dim acDBObj As DBObject = acTrans.GetObject(OtherTextObjID, OpenMode.ForRead)
                    If TypeOf acDBObj Is MText Then
                        Dim OtherText As MText = acDBObj
                        Dim Var As String = GetOtherDisplayTextHandle(OtherText)
                        If Var = DisplayText.Handle.Value.ToString Then
                            OtherText.UpgradeOpen()
                            OtherText.Contents = DisplayText.Contents
                            OtherText.Visible = DisplayText.Visible
                            If DisplayText.Contents.Trim <> String.Empty Then
                                OtherText.UseBackgroundColor = True
                                OtherText.BackgroundFill = True
                                OtherText.BackgroundScaleFactor = 1.1
                            End If

                            OtherText.DowngradeOpen()
                        End If
                        OtherText.Dispose()
                    End If
                Else
                    ' The purge runs in its own transaction before any new copy exists, so the
                    ' copy made below can't be removed by it.
                    RemoveUnusedOtherDisplayText()
                    If ObjSettingsutility Is Nothing Then
                        ObjSettingsutility = CUtility.ReadData(acDocument)
                    End If
                    Dim dblMinConLen As Double = ObjSettingsutility.MinConLengthDualDispText
                    Dim bDispSide As Boolean = ObjSettingsutility.DisplayTextBothSide
                    If bDispSide Then
                        ' With a minimum length of 10, a 9.5-long line gets no copy, while a line
                        ' exactly 10 long does.
                        If ConLine.Length >= dblMinConLen Then
                            Dim OtherTextID As ObjectId = CopyConnDisplayText(DisplayText, acTrans)
                            Dim DispText1 As MText = acTrans.GetObject(OtherTextID, OpenMode.ForWrite)
                            ' The copied text is moved to a position computed from the polyline
                            ' before the two labels are linked.
                            DispText1.Location = GetTextPosition(ConLine, DispText1, True)
                            ' Both labels store each other's handles. This mutual link is what the
                            ' sync branch above and the purge routine check for.
                            AddXdataForOtherDisplayText(acDocument, acTrans, DispText1, DisplayText.Handle.Value.ToString)
                            AddXdataForOtherDisplayText(acDocument, acTrans, DisplayText, DispText1.Handle.Value.ToString)
                        End If
                    End If

                End If
                acTrans.Commit()
            Catch
                ' Any failure rolls back the whole call, including a partly made copy.
                acTrans.Abort()
            End Try
        End Using

    End Sub
    ''' <summary>
    ''' Deletes copies whose pairing is broken. Every entity carrying OtherDisplayText xdata is
    ''' selected, and labels that also carry HyDrawConTextVisible xdata are masters and are skipped.
    ''' A copy is erased when its stored master handle doesn't resolve to a live object, or when
    ''' that master names a different text as its partner.
    ''' </summary>
    Private Sub RemoveUnusedOtherDisplayText()
        Dim oTb(0) As TypedValue
        oTb.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "OtherDisplayText"), 0)
        Dim oSelFilter As SelectionFilter = New SelectionFilter(oTb)
        Dim oSelectResult As PromptSelectionResult = acDocument.Editor.SelectAll(oSelFilter)
        ' Any status other than OK, such as nothing matching the filter, ends the method without
        ' opening a transaction.
        If oSelectResult.Status = PromptStatus.OK Then

            Dim OtherDispTextIDs As ObjectId() = oSelectResult.Value.GetObjectIds()
            Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
                Try
                    If OtherDispTextIDs.Length > 0 Then
                        For Each ObjId As ObjectId In OtherDispTextIDs
                            Dim DispText As Entity = acTrans.GetObject(ObjId, OpenMode.ForRead)
                            If TypeOf DispText Is MText Then
                                Dim Xdat As ResultBuffer = DispText.GetXDataForApplication("HyDrawConTextVisible")
                                If Xdat Is Nothing Then
                                    Dim TextHandle As String = GetOtherDisplayTextHandle(DispText)
                                    Dim ObId As ObjectId = PublicFunctions.GetObjectIDFromHandle(TextHandle)
                                    If ObId.IsNull = True Or ObId.IsErased = True Then
                                        ' The master is null or erased, so this copy has nothing
                                        ' left to mirror.
                                        DispText.UpgradeOpen()
                                        DispText.Erase()

                                    Else
                                        Dim OtherText As MText = acTrans.GetObject(ObId, OpenMode.ForRead)
                                        TextHandle = GetOtherDisplayTextHandle(DispText)
                                        ' A partner text is kept only when its master stores this
                                        ' text's handle as its partner. Any other pairing is erased.
                                        If GetOtherDisplayTextHandle(OtherText) = DispText.Handle.Value.ToString Then
                                        Else
                                            DispText.UpgradeOpen()
                                            DispText.Erase()

                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    acTrans.Commit()
                Catch ex As Exception
                    acTrans.Abort()
                End Try
            End Using
        End If

    End Sub
    ''' <summary>
    ''' Copies contents and visibility from a master onto each given text whose HyDrawConText xdata
    ''' compares equal to the master's under the ResultBuffer equality operator. Background settings
    ''' are not changed here, unlike in the non-RefEdit sync.
    ''' </summary>
    Public Sub UpdateOtherDisplayTextInRefEdit(ByVal DisplayText As MText, ByVal OtherTextCol As ObjectIdCollection)
        Dim OtherTextHanlde As Integer = 0
        Dim MasterDisplayTextHandle As Integer = 0

        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
            Try
                OtherTextHanlde = GetOtherDisplayTextHandle(DisplayText)
                For Each OtherTextID As ObjectId In OtherTextCol
                    Dim OtherText As MText = acTrans.GetObject(OtherTextID, OpenMode.ForRead)
                    MasterDisplayTextHandle = GetOtherDisplayTextHandle(OtherText)

                    If DisplayText.GetXDataForApplication("HyDrawConText") = OtherText.GetXDataForApplication("HyDrawConText") Then
                        OtherText.UpgradeOpen()
                        OtherText.Contents = DisplayText.Contents
                        OtherText.Visible = DisplayText.Visible
                        OtherText.DowngradeOpen()

                    End If

                Next

                acTrans.Commit()
            Catch
                ' Any failure rolls back every copy updated so far in this call.
                acTrans.Abort()
            End Try
        End Using

    End Sub
    Public Function GetConnectionDisplayTextHandles(ByVal oEntity As Entity) As Collection
        ' The entity is converted to Polyline first, so any other entity type raises an invalid
        ' cast.
        Dim Con As Polyline = oEntity
        Dim DispTextHandles As Collection = PublicFunctions.GetDisplayTextHandles(Con)
        Return DispTextHandles
    End Function
    ''' <summary>
    ''' Sets one property's visibility on a connection's labels. Model space is scanned once to
    ''' split MText into masters, which carry HyDrawConTextVisible xdata, and copies, which carry
    ''' only OtherDisplayText xdata. A master belongs to this connection when its stored line handle
    ''' equals the polyline's handle or the value from oEntOriginalHandle. oPropSpec is late-bound
    ''' and must expose InternalName.
    ''' </summary>
    Public Sub ShowHideDisplayTextNew(ByVal Conline As Polyline, ByVal oPropSpec As Object, ByVal Visible As Boolean)
        Dim DispTextIDs As ObjectIdCollection = New ObjectIdCollection()
        Dim OtherDispTextIDs As ObjectIdCollection = New ObjectIdCollection()
        ' The document lock is held for the whole scan and update, around the single transaction.
        Using acDocument.LockDocument()
            Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
                Try
                    Dim bt As BlockTable = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)
                    Dim btr As BlockTableRecord = acTrans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                    Dim btrEnumerator As BlockTableRecordEnumerator = btr.GetEnumerator()
                    While (btrEnumerator.MoveNext())
                        Dim oEntity As Entity = acTrans.GetObject(btrEnumerator.Current, OpenMode.ForRead)
                        If TypeOf (oEntity) Is MText Then
                            Dim DispText As MText = oEntity
                            Dim Xdat As ResultBuffer = DispText.GetXDataForApplication("HyDrawConTextVisible")
                            If Xdat IsNot Nothing Then
                                DispTextIDs.Add(DispText.ObjectId)
                            Else
                                Xdat = DispText.GetXDataForApplication("OtherDisplayText")
                                If Xdat IsNot Nothing Then
                                    OtherDispTextIDs.Add(DispText.ObjectId)
                                End If
                            End If
                        End If
                    End While
                    Dim PropUpdated As Boolean = False
                    If DispTextIDs.Count > 0 Then
                        For Each ObjID As ObjectId In DispTextIDs
                            Dim Ent As Entity = acTrans.GetObject(ObjID, OpenMode.ForRead)
                            If TypeOf Ent Is MText Then
                                Dim DispText As MText = Ent
                                Dim DisplayTextHandle As String = DispText.Handle.Value
                                If ObjID.IsNull = False And ObjID.IsErased = False Then
                                    Dim LineHandle As String = GetLineHandleOfDisplayText(DispText)
                                    Dim oOriginalHandle As String = oEntOriginalHandle(Conline)
                                    If (LineHandle = oOriginalHandle) Or (LineHandle = Conline.Handle.Value.ToString) Then
                                        ' The label and its copies are refreshed only when the
                                        ' xdata update returns True. The refresh receives every
                                        ' copy found in the scan, not just this label's partner.
                                        If PublicFunctions.UpdateVisibilityXDataInDisplayText(DispText, oPropSpec.InternalName, Visible, acTrans) Then
                                            RefreshDisplayTextValueInRefEdit(Conline, DispText, OtherDispTextIDs)
                                            PropUpdated = True
                                        End If
                                    Else

                                    End If
                                Else
                                    ' Reached only for an id that is null or erased. The old-label
                                    ' path then runs when showing, or when the label is erased.
                                    If Visible = True Or DispText.ObjectId.IsErased = True Then
                                        AddorReplaceOldDisplayProperty(Conline, oPropSpec.InternalName, Visible, acTrans)
                                        PropUpdated = True
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' With no master labels anywhere in model space, the old-label conversion
                        ' creates the label for this property.
                        AddorReplaceOldDisplayProperty(Conline, oPropSpec.InternalName, Visible, acTrans)
                        PropUpdated = True
                    End If
                    ' Masters exist, but none belonged to this connection or was updated, so the
                    ' conversion path still applies the request.
                    If PropUpdated = False Then
                        AddorReplaceOldDisplayProperty(Conline, oPropSpec.InternalName, Visible, acTrans)
                    End If
                    acTrans.Commit()
                Catch
                    acTrans.Abort()
                End Try
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Converts a connection's old single-line text labels into the current form while applying one
    ''' property's visibility. The old handles map a property name, or "ItemID", to an old text.
    ''' Each live DBText is recreated through ShowLabelValue for the item ID, or through
    ''' AddConnectionDisplayProperties for a property, and the old text is then erased. Recreated
    ''' properties keep their old visibility, except the named property, which gets Visible. With no
    ''' old texts, only the named property is created.
    ''' </summary>
    Private Sub AddorReplaceOldDisplayProperty(ByVal Conline As Polyline, ByVal InternalName As String, ByVal Visible As Boolean, ByVal acTrans As Transaction, Optional ByVal HyDrawData As HyDrawGenData = Nothing, Optional oHyDrwDataIntrfc As ConnectionLineData = Nothing)
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = CUtility.ReadData(acDocument)
        Dim dblTextSize As Double = ObjSettingsutility.DisplayTextSize
        Dim OldTextHandles As Dictionary(Of String, String) = GetOldDisplayTextHandles(Conline)

        If HyDrawData Is Nothing Then HyDrawData = New HyDrawGenData
        ' The data interface is disposed in Finally only when it was created here; one supplied by
        ' the caller stays the caller's to dispose.
        Dim ownsDataIntrfc As Boolean = False
        If oHyDrwDataIntrfc Is Nothing Then
            oHyDrwDataIntrfc = New ConnectionLineData
            ownsDataIntrfc = True
        End If
        Try
        If OldTextHandles.Count > 0 Then
            For Each kvp As KeyValuePair(Of String, String) In OldTextHandles
                Dim OldTextID As ObjectId = PublicFunctions.GetObjectIDFromHandle(kvp.Value)
                If OldTextID.IsNull = False And OldTextID.IsErased = False Then
                    Dim TextEnt As Entity = acTrans.GetObject(OldTextID, OpenMode.ForRead)
                    ' A live entry that isn't a DBText is neither recreated nor erased.
                    If TypeOf TextEnt Is DBText Then
                        Dim Dbtext As DBText = TextEnt
                        If kvp.Key = "ItemID" Then
                            Dim ItemID As String = GetPropValue(acTrans, Conline, "ItemID", "InternalProperties")
                            ShowLabelValue(Conline.ObjectId, ItemID)
                        Else
                            If kvp.Key = InternalName Then
                                AddConnectionDisplayProperties(Conline.ObjectId, kvp.Key, dblTextSize, HyDrawData, Visible, "", False, oHyDrwDataIntrfc)
                            Else
                                AddConnectionDisplayProperties(Conline.ObjectId, kvp.Key, dblTextSize, HyDrawData, Dbtext.Visible, "", False, oHyDrwDataIntrfc)
                            End If

                        End If

                        ' The old text is erased only after its visibility has been read for the
                        ' recreated label.
                        Dbtext.UpgradeOpen()
                        Dbtext.Erase()
                    End If
                Else
                    ' An entry whose old text is gone shows the item ID, if there is one, and adds
                    ' the named property. With several missing entries this runs once per entry.
                    Dim ItemID As String = GetPropValue(acTrans, Conline, "ItemID", "InternalProperties")
                    If ItemID <> "" Then
                        ShowLabelValue(Conline.ObjectId, ItemID)
                    End If
                    If InternalName <> "ItemID" Then
                        AddConnectionDisplayProperties(Conline.ObjectId, InternalName, dblTextSize, HyDrawData, Visible, "", False, oHyDrwDataIntrfc)
                    End If
                End If

            Next

        Else
            ' With no old texts, an item ID request re-shows the label, and an empty name does
            ' nothing.
            If InternalName = "ItemID" Then
                Dim ItemID As String = GetPropValue(acTrans, Conline, "ItemID", "InternalProperties")
                ShowLabelValue(Conline.ObjectId, ItemID)
            Else
                If InternalName <> "" Then
                    AddConnectionDisplayProperties(Conline.ObjectId, InternalName, dblTextSize, HyDrawData, Visible, "", False, oHyDrwDataIntrfc)
                End If
            End If

        End If
        Finally
            If ownsDataIntrfc AndAlso oHyDrwDataIntrfc IsNot Nothing Then
                oHyDrwDataIntrfc.Dispose()
            End If
        End Try
    End Sub
#End Region
End Class
