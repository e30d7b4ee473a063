' Builds and updates the text labels that sit beside connection polylines in the drawing.
' AddConnectionDisplayProperties and AddConnectionDisplayPropertiesSingle read a connection's
' model and design properties and look up which properties its connection type displays. They
' format each value with prefix, suffix and one or two units, then pass the text to
' AddConnDisplayText and record the returned handle on the line. ShowLabelValue puts an item
' number at the front of the line's label through AddLableText, which either edits the label found
' by the stored handle or creates a new MText, optionally with a twin on the other side. Each of
' the three label-building methods lazily loads the shared ObjSettingsutility for text size,
' drawing unit and dual-unit display.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports System.Runtime.InteropServices
Imports System.Math
Imports HyDrawSystem
Imports HyDrawCAD_ObjectsManager
Imports System.Data.SqlClient
Imports HyDrawCAD_DataInterface

Partial Public Class ConnectionProperties

#Region "Display Property of Connection"

    ''' <summary>
    ''' Builds one label text for an already opened connection entity inside the caller's
    ''' transaction, which the caller must commit. The text starts with the passed oValue and gets
    ''' one formatted piece appended per display-property row. obj and objGenData are declared As
    ''' Object, so every call on them is resolved at run time.
    ''' </summary>
    Public Sub AddConnectionDisplayProperties(ByVal acTrans As Transaction, ByVal oEntity As Entity, ByVal PropInternalName As String, ByVal DeltaDist As Double, Optional ByVal IsVisible As Boolean = False, Optional ByVal oValue As String = "", Optional ByVal AddonRight As Boolean = False)
        Dim txtsuffix As String = String.Empty
        Dim txtprefix As String = String.Empty
        Dim obj As Object = Nothing
        Dim UniCategoryStr As String
        Dim unitCatId As Integer
        Dim oPropDataType As PropertySpec.EnumDataType
        Dim objGenData As Object = Nothing

        Try
            obj = New HyDrawCAD_DataInterface.ConnectionLineData
            If ObjSettingsutility Is Nothing Then
                ' The settings are read from the active document once and cached in the shared
                ' field for later calls.
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
            Dim sDisplayTextSize As Double = ObjSettingsutility.DisplayTextSize
            Dim oDrawingUnitType As HyDrawSystem.Utilities.EnumUnitType = ObjSettingsutility.DrawingUnit
            objGenData = New HyDrawCAD_DataInterface.HyDrawGenData

            ' The entity must be a Polyline; any other type throws here and ends in the message
            ' box below.
            Dim objConnLine As Autodesk.AutoCAD.DatabaseServices.Polyline = CType(oEntity, Autodesk.AutoCAD.DatabaseServices.Polyline)
            Dim oConnection As New HyDrawSystem.Connection
            ReadConnectionModelProperties(acTrans, objConnLine, oConnection)
            Dim ConnType As String = oConnection.InternalProperties("ConnectionType").Value
            ' Connections without a ConnectionType fall back to ConnectorType; if that lookup
            ' throws, the method leaves quietly, and the Finally block still disposes both
            ' helpers.
            If ConnType.Trim = "" Then
                Try
                    ConnType = oConnection.InternalProperties("ConnectorType").Value
                Catch ex As System.Exception
                    Exit Sub
                End Try
            End If

            ' The type is mapped to its internal name before it is used as the key for the
            ' display-property lookup.
            ConnType = GetConnectionTypeInternalName(ConnType)
            Dim InternalUnit As String = String.Empty
            ' PropertiesDetail lists the properties shown for this connection type, and
            ' DataTableFromDB holds the formatting details (prefix, suffix, ShowUnit, design flag)
            ' for them.
            Dim PropertiesDetail As DataTable = obj.GetConnectionDisplayPropertiesPhysicalConnectionChanged(ConnType)
            Dim DataTableFromDB As DataTable = obj.GetDisplayPropertyInfo(PropertiesDetail)
            Dim DisplayText As String = oValue

            ' Each row resets oValue, so only this row's formatted piece is appended to
            ' DisplayText at the end of the pass.
            For Each row As DataRow In DataTableFromDB.Rows
                Dim isDesignProperty As Boolean = row("isDesignProperty")
                Dim propIntName As Integer = row("PropertyID")
                Dim propIndex As Integer = row("PropIndex")
                Dim ShowUnit As Boolean = row("ShowUnit")

                ' Null prefix and suffix columns become empty strings, so the checks below can
                ' compare with "".
                If Not IsDBNull(row("Prefix")) Then
                    txtprefix = row("Prefix")
                Else
                    txtprefix = String.Empty
                End If

                If Not IsDBNull(row("Suffix")) Then
                    txtsuffix = row("Suffix")
                Else
                    txtsuffix = String.Empty
                End If

                oValue = String.Empty
                InternalUnit = String.Empty
                Dim PropertyVal As String = String.Empty

                ' Model and design properties are named and categorised through different lookups
                ' and read from separate collections. If the property does not exist on the
                ' connection, PropertyVal stays empty and the row adds nothing.
                If isDesignProperty = False Then
                    UniCategoryStr = obj.GetPropertyInternalName(propIntName)
                    unitCatId = obj.GetPropertyUnitCategoryID(UniCategoryStr)
                    If oConnection.ModelData.PropertyExists(UniCategoryStr) Then
                        PropertyVal = oConnection.ModelData.Item(UniCategoryStr).Value
                        oPropDataType = oConnection.ModelData.Item(UniCategoryStr).Datatype
                    End If
                Else
                    UniCategoryStr = obj.GetDesignPropertyInternalName(propIntName)
                    unitCatId = obj.GetDesignPropertyUnitCategoryID(UniCategoryStr)
                    If oConnection.DesignData.PropertyExists(UniCategoryStr) Then
                        PropertyVal = oConnection.DesignData.Item(UniCategoryStr).Value
                        oPropDataType = oConnection.DesignData.Item(UniCategoryStr).Datatype
                    End If
                End If

                Dim oInterName As String = String.Empty
                Dim oDisName As String = String.Empty
                ' The same unit category is resolved twice: True gives the internal unit and False
                ' the display unit, both for the drawing's unit system.
                Dim InternalUnitval As String = PublicFunctions.GetUnitForInsertSymbol(unitCatId, oInterName, True, oDrawingUnitType, ObjHyDrawUnits)
                Dim DisplayUnitval As String = PublicFunctions.GetUnitForInsertSymbol(unitCatId, oDisName, False, oDrawingUnitType, ObjHyDrawUnits)

                Dim Col1Val As String = CStr(PropertiesDetail.Rows(0)(1))

                ' The check uses the first row of PropertiesDetail on every pass, compared without
                ' regard to case, so either every row contributes text or none does.
                If Col1Val.ToUpperInvariant = PropInternalName.ToUpperInvariant Then
                    If UniCategoryStr <> "" Then
                        If PropertyVal <> "" Then
                            ' oValue was just cleared, so the prefix becomes the start of this
                            ' row's piece.
                            If txtprefix <> "" Then
                                oValue = txtprefix & oValue
                            End If

                            ' A second, converted value is shown only when dual-unit display is on
                            ' and the property is a Double. An empty display unit means the
                            ' category has no second unit, and the single-unit form is used.
                            If ObjSettingsutility.DisplayDualUnit = True AndAlso oPropDataType = PropertySpec.EnumDataType.Double Then
                                If DisplayUnitval <> "" Then 'It means the property will show the dual unit
                                    Dim currentPropText As String = objGenData.GetConvertedValue(PropertyVal, InternalUnitval, DisplayUnitval)
                                    If ShowUnit Then
                                        ' For example, prefix "D=", value "100", internal unit
                                        ' "mm", display unit "in" and converted text c give "D=100
                                        ' mm(c in)" with ShowUnit, or "D=100(c)" without it.
                                        oValue = oValue & PropertyVal & " " & InternalUnitval & "(" & currentPropText & " " & DisplayUnitval & ")"
                                    Else
                                        oValue = oValue & PropertyVal & "(" & currentPropText & ")"
                                    End If
                                Else
                                    If ShowUnit = True Then
                                        oValue = oValue & PropertyVal & " " & InternalUnitval
                                    Else
                                        oValue = oValue & PropertyVal
                                    End If
                                End If
                            Else
                                If ShowUnit = True Then
                                    oValue = oValue & PropertyVal & " " & InternalUnitval
                                Else
                                    oValue = oValue & PropertyVal
                                End If
                            End If
                            If ShowUnit Then
                                oValue = oValue & String.Empty & InternalUnit
                            End If
                            If txtsuffix <> "" Then
                                oValue = oValue & txtsuffix
                            End If
                        End If
                    End If
                End If
                DisplayText = DisplayText & oValue
            Next

            ' Blank text creates no label. Otherwise the new text's handle is stored on the line,
            ' so GetDisplayTextHandle can find the label later.
            If DisplayText.Trim <> "" Then
                Dim DispTextObjID As String = AddConnDisplayText(acTrans, objConnLine, PropInternalName, DisplayText, sDisplayTextSize, IsVisible)
                PublicFunctions.AddDisplayTextHandle(objConnLine, DispTextObjID)
            End If
        Catch ex As System.Exception
            ' Any failure is shown to the user as a message box and not rethrown.
            MsgBox(ex.Message)
        Finally
            ' Both data objects are disposed whether or not the build succeeded.
            If objGenData IsNot Nothing Then
                objGenData.Dispose()
                objGenData = Nothing
            End If
            If obj IsNot Nothing Then
                obj.dispose()
                obj = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the label for a single display property, identified by PropInternalName, in a
    ''' transaction this method opens and commits itself. A caller that labels many lines can pass
    ''' its own data interface in oHyDrwDataIntrfc to reuse it across calls.
    ''' </summary>
    Public Sub AddConnectionDisplayPropertiesSingle(ByVal EntityObjID As ObjectId, ByVal PropInternalName As String, ByVal oDeltaDist As Double, Optional ByVal sIsVisible As Boolean = False, Optional ByVal oValue As String = "", Optional ByVal AddonRight As Boolean = False, Optional ByVal oHyDrwDataIntrfc As Object = Nothing)
        Dim txtsuffix As String = String.Empty
        Dim txtprefix As String = String.Empty
        Dim unitCatId As Integer
        Dim oPropDataType As PropertySpec.EnumDataType
        Dim objGenData As Object = Nothing
        Dim ownsDataIntrfc As Boolean = False

        Try
            ' ownsDataIntrfc records whether the interface was created here, so the Finally block
            ' disposes only that one and leaves a caller-supplied interface open.
            If oHyDrwDataIntrfc Is Nothing Then
                oHyDrwDataIntrfc = New HyDrawCAD_DataInterface.ConnectionLineData
                ownsDataIntrfc = True
            End If
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
            Dim sDisplayTextSize As Double = ObjSettingsutility.DisplayTextSize
            Dim oDrawingUnitType As HyDrawSystem.Utilities.EnumUnitType = ObjSettingsutility.DrawingUnit
            objGenData = New HyDrawCAD_DataInterface.HyDrawGenData

            ' Every error inside this block aborts the transaction, so no partial label is
            ' written. The error itself is swallowed and not reported.
            Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim objConnLine As Autodesk.AutoCAD.DatabaseServices.Polyline = CType(acTrans.GetObject(EntityObjID, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Polyline)
                Dim oConnection As New HyDrawSystem.Connection
                ReadConnectionModelProperties(acTrans, objConnLine, oConnection)
                Dim ConnType As String = oConnection.InternalProperties("ConnectionType").Value
                ' Unlike the multi-property method, there is no guard here: a missing
                ' ConnectorType throws and aborts the transaction.
                If ConnType.Trim = "" Then
                    ConnType = oConnection.InternalProperties("ConnectorType").Value
                End If

                ConnType = GetConnectionTypeInternalName(ConnType)
                Dim InternalUnit As String = String.Empty
                Dim PropertiesDetail As DataTable = oHyDrwDataIntrfc.GetConnectionDisplayPropertiesPhysicalConnectionChanged(ConnType)

                Dim iPropDispId As Integer
                ' Finds the display id whose name in column 1 equals PropInternalName exactly,
                ' including case. If none matches, iPropDispId keeps its default of 0.
                For iRowIndex = 0 To PropertiesDetail.Rows.Count - 1
                    If (PropertiesDetail.Rows(iRowIndex).Item(1).Equals(PropInternalName)) Then
                        iPropDispId = PropertiesDetail.Rows(iRowIndex).Item(0)
                        Exit For
                    End If
                Next
                ' This table already carries internal names and unit categories, so the loop below
                ' reads them from the row instead of looking them up separately.
                Dim DataTableFromDB As DataTable = oHyDrwDataIntrfc.GetDisplayPropertyInfoWithPropDetails(PropertiesDetail)
                Dim DriveStr As String = oValue
                Dim loopIndex As Integer = 0
                If Not DataTableFromDB Is Nothing Then
                    For Each row As DataRow In DataTableFromDB.Rows
                        ' Only rows for the chosen display id are used. Each match writes its own
                        ' label through AddConnDisplayText, not a combined text.
                        If row(0) = iPropDispId Then
                            Dim isDesignProperty As Boolean = row("isDesignProperty")
                            Dim propIndex As Integer = row("PropIndex")
                            Dim ShowUnit As Boolean = row("ShowUnit")

                            If Not IsDBNull(row("Prefix")) Then
                                txtprefix = row("Prefix")
                            Else
                                txtprefix = String.Empty
                            End If

                            If Not IsDBNull(row("Suffix")) Then
                                txtsuffix = row("Suffix")
                            Else
                                txtsuffix = String.Empty
                            End If

                            oValue = String.Empty
                            InternalUnit = String.Empty
                            Dim PropValStr As String = String.Empty
                            Dim propIntName As String

                            ' Model and design properties use different name and unit-category
                            ' columns of the same row.
                            If Not isDesignProperty Then
                                propIntName = CType(row("InternalName"), String)
                                unitCatId = CType(row("UnitCategory"), Integer)
                                If oConnection.ModelData.PropertyExists(propIntName) Then
                                    PropValStr = oConnection.ModelData.Item(propIntName).Value
                                    oPropDataType = oConnection.ModelData.Item(propIntName).Datatype
                                End If
                            Else
                                propIntName = CType(row("DesignInternalName"), String)
                                unitCatId = CType(row("DesignUnitCat"), Integer)
                                If oConnection.DesignData.PropertyExists(propIntName) Then
                                    PropValStr = oConnection.DesignData.Item(propIntName).Value
                                    oPropDataType = oConnection.DesignData.Item(propIntName).Datatype
                                End If
                            End If

                            Dim oInterName As String = String.Empty
                            Dim oDisName As String = String.Empty
                            Dim InternalUnitval As String = PublicFunctions.GetUnitForInsertSymbol(unitCatId, oInterName, True, oDrawingUnitType, ObjHyDrawUnits)
                            Dim DisplayUnitval As String = PublicFunctions.GetUnitForInsertSymbol(unitCatId, oDisName, False, oDrawingUnitType, ObjHyDrawUnits)
                            ' An empty name or a missing value leaves oValue empty. The display
                            ' text is still added below with that empty content.
                            If propIntName <> "" Then
                                If PropValStr <> "" Then
                                    If txtprefix <> "" Then
                                        oValue = txtprefix & oValue
                                    End If

                                    ' Same dual-unit rule as in AddConnectionDisplayProperties:
                                    ' the converted value in brackets appears only when dual
                                    ' display is on, the property is a Double and the category has
                                    ' a display unit.
                                    If ObjSettingsutility.DisplayDualUnit = True AndAlso oPropDataType = PropertySpec.EnumDataType.Double Then
                                        If DisplayUnitval <> "" Then 'It means the property will show the dual unit
                                            Dim currentPropText As String = objGenData.GetConvertedValue(PropValStr, InternalUnitval, DisplayUnitval)
                                            If ShowUnit = True Then
                                                oValue = oValue & PropValStr & " " & InternalUnitval & "(" & currentPropText & " " & DisplayUnitval & ")"
                                            Else
                                                oValue = oValue & PropValStr & "(" & currentPropText & ")"
                                            End If
                                        Else
                                            If ShowUnit = True Then
                                                oValue = oValue & PropValStr & " " & InternalUnitval
                                            Else
                                                oValue = oValue & PropValStr
                                            End If
                                        End If
                                    Else
                                        If ShowUnit = True Then
                                            oValue = oValue & PropValStr & " " & InternalUnitval
                                        Else
                                            oValue = oValue & PropValStr
                                        End If
                                    End If
                                    If ShowUnit = True Then
                                        oValue = oValue & String.Empty & InternalUnit
                                    End If
                                    If txtsuffix <> "" Then
                                        oValue = oValue & txtsuffix
                                    End If
                                End If
                            End If
                            ' DriveStr is replaced, not appended to, so the passed oValue is never
                            ' part of the text once a row matches.
                            DriveStr = oValue
                            ' The handle of each label created is recorded on the connection line.
                            Dim DispTextObjID As String = AddConnDisplayText(acTrans, objConnLine, PropInternalName, DriveStr, sDisplayTextSize, sIsVisible)
                            PublicFunctions.AddDisplayTextHandle(objConnLine, DispTextObjID)
                        End If
                    Next
                End If
                ' The commit is reached only if every row was handled without an exception.
                acTrans.Commit()
            Catch ex As System.Exception
                acTrans.Abort()
            Finally
                acTrans.Dispose()
            End Try
        Catch ex As System.Exception
        Finally
            ' Only an interface created by this call is disposed here.
            If ownsDataIntrfc AndAlso oHyDrwDataIntrfc IsNot Nothing Then
                oHyDrwDataIntrfc.Dispose()
            End If
            If objGenData IsNot Nothing Then
                objGenData.Dispose()
                objGenData = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Puts LineID at the front of the connection's label in a transaction of its own. Any failure
    ''' aborts the transaction without a message.
    ''' </summary>
    Public Sub ShowLabelValue(ByVal ConlineObjID As ObjectId, ByVal LineID As String)
        Dim DispTextObjID As String = String.Empty
        Dim acTrans As Transaction = acDocument.TransactionManager.StartTransaction
        Try
            Dim Conline As Autodesk.AutoCAD.DatabaseServices.Polyline = CType(acTrans.GetObject(ConlineObjID, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Polyline)
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
            Dim sDisplayTextSize As Double = ObjSettingsutility.DisplayTextSize
            ' AddLableText returns an empty string when it fails, and that value is still passed
            ' on to AddDisplayTextHandle.
            DispTextObjID = AddLableText(acTrans, Conline, sDisplayTextSize, LineID)
            PublicFunctions.AddDisplayTextHandle(Conline, DispTextObjID)
            acTrans.Commit()

        Catch
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the handle value of the label as a decimal string, or an empty string on any error.
    ''' It reuses the label whose handle is stored on the line when that label still exists;
    ''' otherwise it creates a new one in model space.
    ''' </summary>
    Private Function AddLableText(ByVal acTrans As Transaction, ByVal Conline As Polyline, ByVal size As Double, ByVal oValue As String) As String
        Dim textObj As Autodesk.AutoCAD.DatabaseServices.MText
        Try
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
            Dim sDummyConLen As Double = ObjSettingsutility.MinConLengthDualDispText
            Dim sDisplayTextBothSide As Boolean = ObjSettingsutility.DisplayTextBothSide
            ' The stored handle string is turned into an ObjectId. An erased label counts as
            ' missing, so a new one is built.
            Dim txtHandleId As String = PublicFunctions.GetDisplayTextHandle(Conline)
            Dim txtObjId As ObjectId = PublicFunctions.GetObjectIDFromHandle(txtHandleId)

            If Not txtObjId.IsNull And Not txtObjId.IsErased Then
                textObj = CType(acTrans.GetObject(txtObjId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.MText)
                ' An empty value leaves the existing contents unchanged, but the label is still
                ' made visible and its ItemID XData is still written.
                If oValue <> "" Then
                    ' The item number that the label already shows, kept in its XData, is taken
                    ' off first, so an update replaces it.
                    Dim shownValue As String = PublicFunctions.ReadValueXDataFromDisplayText(textObj, "ItemID")
                    ' Taking at most the full length covers the case where the contents are
                    ' exactly the old item number, which leaves an empty string.
                    If shownValue <> "" AndAlso (textObj.Contents = shownValue OrElse textObj.Contents.StartsWith(shownValue & "-")) Then textObj.Contents = textObj.Contents.Substring(Math.Min(shownValue.Length + 1, textObj.Contents.Length))
                    If textObj.Contents = "" Then
                        textObj.Contents = oValue
                    Else
                        ' The item number goes in front with a dash. For example, contents "DN100"
                        ' and value "L12" become "L12-DN100", and "L12-DN100" with "L13" becomes
                        ' "L13-DN100".
                        textObj.Contents = textObj.Contents.Insert(0, oValue & "-")
                    End If
                End If
                textObj.Visible = True
                ' The twin label on the other side of the line is updated from this one, so both
                ' sides show the same text.
                UpdateOtherDisplayText(textObj, Conline)
                ' The new item number is stored, so the next update can strip it off again.
                PublicFunctions.UpdateValueXDataInDisplayText(textObj, "ItemID", oValue, acTrans, False)
                ' The label is returned to read mode before the handle is taken.
                textObj.DowngradeOpen()
                Return textObj.Handle.Value.ToString
            Else
                ' The block table and model space are opened for write because the new label is
                ' appended to model space.
                Dim acBlkTbl As BlockTable = CType(acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
                Dim acBlkTblRec As BlockTableRecord = CType(acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
                textObj = New Autodesk.AutoCAD.DatabaseServices.MText
                textObj.SetDatabaseDefaults()
                textObj.TextStyleId = GetTextStyleID(acTrans)
                textObj.TextHeight = size
                textObj.Contents = oValue.Trim
                textObj.Rotation = 0
                ' The background mask hides the line under the text; the scale factor of 1.1 makes
                ' the mask a little larger than the text.
                textObj.UseBackgroundColor = True
                textObj.BackgroundFill = True
                textObj.BackgroundScaleFactor = 1.1
                textObj.Visible = True

                ' A label with no text still gets a single space and is hidden, so it exists and
                ' its handle can be found and filled later.
                If textObj.Contents = String.Empty Then
                    textObj.Contents = " "
                    textObj.Visible = False
                End If
                ' False places the text on the first side of the line; the twin below uses True
                ' for the other side.
                textObj.Location = GetTextPosition(Conline, textObj, False)
                ' Labels are placed on the ISO_TEX_DES layer.
                textObj.LayerId = PublicFunctions.GetLayerID(acDocument, acTrans, "ISO_TEX_DES")
                ' The XData links the label to its connection line.
                PublicFunctions.AddXdataToDisplayText(acDocument, acTrans, textObj, Conline)
                acBlkTblRec.AppendEntity(textObj)
                acTrans.AddNewlyCreatedDBObject(textObj, True)
                ' A second label is created only when both-side display is on and the line is at
                ' least MinConLengthDualDispText long.
                If sDisplayTextBothSide Then
                    If Conline.Length >= sDummyConLen Then
                        ' The copy is opened for write so it can be moved to the other side.
                        Dim dupTextID As ObjectId = CopyConnDisplayText(textObj, acTrans)
                        Dim dupText As Autodesk.AutoCAD.DatabaseServices.MText = acTrans.GetObject(dupTextID, OpenMode.ForWrite)
                        dupText.Location = GetTextPosition(Conline, dupText, True)
                        ' Each label stores the other's handle in its XData, which is how the twin
                        ' is found during later updates.
                        PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, dupText, textObj.Handle.Value.ToString)
                        PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, textObj, dupText.Handle.Value.ToString)
                    End If
                End If
                ' The visibility XData is written after the twin is copied, so it is added to the
                ' original label only.
                PublicFunctions.AddVisibilityXdataToDisplayText(acDocument, acTrans, textObj, "ItemID", oValue, textObj.TextHeight, True, ObjSettingsutility)
                ' Both tables are returned to read mode once the new entities are appended.
                acBlkTblRec.DowngradeOpen()
                acBlkTbl.DowngradeOpen()
                Return textObj.Handle.Value.ToString
            End If
        Catch ex As System.Exception
            ' Any error here returns an empty handle instead of throwing to the caller.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Forwards to PublicFunctions.AddXdataToDisplayText for the active document, linking a label
    ''' to its connection line from outside this class.
    ''' </summary>
    Public Sub AddConXdataToDisplayText(ByVal acTrans As Transaction, ByVal textObj As Autodesk.AutoCAD.DatabaseServices.MText, ByVal Conline As Autodesk.AutoCAD.DatabaseServices.Polyline)
        PublicFunctions.AddXdataToDisplayText(acDocument, acTrans, textObj, Conline)
    End Sub

#End Region

End Class
