' Keeps the display-property definitions of connection polylines and their on-drawing display text
' in step. Each definition is an XML string held in an Xrecord named "DisplayProperty" in the
' polyline's extension dictionary. SaveDisplayProperties builds a whole definition from the line
' type's library rows. RefreshDisplayProperty merges a stored definition with a supplied library
' table, and can add, update or rewrite display text on the way. GetDispPropValue supplies both
' the <Property> XML and the formatted text for one display property, and the lazily loaded
' ObjSettingsutility field supplies drawing unit and text size to all of them.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawSystem.ExceptionManagement
Imports System.Xml
Imports Autodesk.AutoCAD.Colors
Imports HyDrawCAD2024LicenseCheck
Imports PublicFunctions = HyDrawCAD2024_CommonFunctions.PublicFunctions
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq
Imports HyDrawSystem.ErrorManagement
Imports HyDrawSystem.Utilities
Imports VestLocalization.Localization

Partial Public Class ConnectionProperties

    ''' <summary>
    ''' This method refresh the Display Property defination as per the display Property definied in the table DISPLAYPROPERTY INFO
    ''' </summary>
    ''' <param name="LineID"></param>
    ''' <param name="DispPropsFromLibrary"></param>
    ''' <param name="addNew"></param>
    ''' <param name="UpdateDefinition"></param>
    ''' <param name="deleteUnused"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RefreshDisplayProperty(ByVal LineID As ObjectId, ByVal DispPropsFromLibrary As System.Data.DataTable, ByVal addNew As Boolean, ByVal UpdateDefinition As Boolean, ByVal deleteUnused As Boolean) As Boolean
        ' Reads, merges and writes back inside one transaction under a document lock. It returns
        ' True only after Commit; any exception aborts the transaction, and the function then
        ' falls through to the Boolean default False.
        Dim oDispPropertiesUI As New HyDrawSystem.DisplayProperties
        Dim oResultBuffer As ResultBuffer = Nothing
        Dim CurDisplayPropertiesStr As String = String.Empty
        ' Settings are loaded once into the shared field and reused by later calls. vTextSize sets
        ' the size of any display text created below.
        If ObjSettingsutility Is Nothing Then
            ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        End If
        Dim vUnit As EnumUnitType = ObjSettingsutility.DrawingUnit
        Dim vTextSize As Double = ObjSettingsutility.DisplayTextSize
        Dim vTextGap As Double = ObjSettingsutility.DisplayTextSize * 1.2
        Dim macro As String = String.Empty
        Dim displayText As ObjectId
        Using doclck As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            Using actrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
                Try
                    Dim oEntity As Polyline = actrans.GetObject(LineID, OpenMode.ForWrite)
                    'get the current display properties and also the collection containing DisplayText
                    Dim oExtensionDictionary As DBDictionary
                    If oEntity.ExtensionDictionary.IsNull Then
                        oResultBuffer = Nothing
                    Else
                        oExtensionDictionary = actrans.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
                    End If
                    Dim oXRecord As Xrecord
                    ' When the polyline has no extension dictionary, oExtensionDictionary is never
                    ' assigned, so GetAt throws and the catch leaves the buffer Nothing. A missing
                    ' "DisplayProperty" entry ends the same way, and both give an empty current
                    ' definition.
                    Try
                        displayText = oExtensionDictionary.GetAt("DisplayProperty")
                        oXRecord = actrans.GetObject(displayText, OpenMode.ForRead)
                        oResultBuffer = oXRecord.Data
                    Catch ex As Exception
                        oResultBuffer = Nothing
                    End Try


                    Dim ConnPropertiesStr As String = GetPropertiesXMLStringFromEntity(oEntity)
                    Dim oPropNode As XmlNode = Nothing
                    CurDisplayPropertiesStr = PublicFunctions.GetStrFromBuffer(oResultBuffer)
                    Dim currDispPropColl As New Collection
                    Dim currDispTextColl As New Collection
                    'Support for Floating
                    Dim MultilineStr As String = "<DisplayProperties>"
                    ' Each child of the root is rebuilt with its DisplayName re-escaped and its
                    ' inner <Property> XML kept as stored. A malformed string is swallowed by the
                    ' empty catch.
                    If CurDisplayPropertiesStr <> String.Empty Then
                        Dim xDoc As XmlDocument
                        xDoc = New XmlDocument
                        Try
                            xDoc.LoadXml(CurDisplayPropertiesStr)
                        Catch ex As Exception
                        End Try
                        If xDoc.ChildNodes.Count > 0 Then
                            For j = 0 To xDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                                Dim InternalName As String = xDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("InternalName").Value
                                Dim DisplayName As String = xDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("DisplayName").Value
                                Dim DispPropStr As String = "<DisplayProperty"
                                DispPropStr &= " InternalName = """ & InternalName & """"
                                DispPropStr &= " DisplayName = """ & ReplaceSpecialCharatersInXmlString(DisplayName) & """"
                                DispPropStr &= ">"
                                oPropNode = xDoc.ChildNodes.Item(0).ChildNodes.Item(j)
                                DispPropStr &= oPropNode.InnerXml
                                DispPropStr &= "</DisplayProperty>"
                                ' Entries are keyed by InternalName so the library loop can find
                                ' and remove them. A duplicate InternalName makes Collection.Add
                                ' throw, which aborts the whole refresh.
                                If IsPropertyVisible(oEntity, InternalName) Then
                                    currDispPropColl.Add(DispPropStr, InternalName)
                                Else
                                    currDispTextColl.Add(DispPropStr, InternalName)
                                End If

                            Next
                        End If
                        xDoc = Nothing
                    End If

                    Dim NewDispPropsInCon As New Collection
                    ' Library columns are used as follows: column 0 is passed to GetDispPropValue
                    ' to fetch the property rows, column 1 is the InternalName key and column 2 is
                    ' the display name. GetDispPropValue fills MultilineStrToUpdate with the
                    ' <Property> XML and returns macro, the text shown on the drawing.
                    For i = 0 To DispPropsFromLibrary.Rows.Count - 1
                        Dim InternalName As String = DispPropsFromLibrary.Rows(i)(1)        'internalName
                        Dim oDispPropName As String = DispPropsFromLibrary.Rows(i)(2)       'DisplayName
                        NewDispPropsInCon.Add(InternalName, InternalName)
                        Dim MultilineStrToUpdate As String = String.Empty
                        macro = GetDispPropValue(MultilineStrToUpdate, InternalName, DispPropsFromLibrary.Rows(i)(0), vUnit, ConnPropertiesStr)
                        Dim DispPropStr As String = "<DisplayProperty"
                        DispPropStr &= " InternalName = """ & InternalName & """"
                        DispPropStr &= " DisplayName = """ & ReplaceSpecialCharatersInXmlString(oDispPropName) & """"
                        DispPropStr &= ">"
                        DispPropStr &= MultilineStrToUpdate
                        DispPropStr &= "</DisplayProperty>"
                        ' A name stored in neither collection is new. It is written into the
                        ' definition only when addNew is set, after its display text is created
                        ' and its handle recorded on the line; otherwise it is left out entirely.
                        If Not currDispPropColl.Contains(InternalName) And Not currDispTextColl.Contains(InternalName) Then
                            If addNew Then
                                'add a new displaytext only in the case of auto connect otherwise don't
                                Dim displayTextID As String
                                displayTextID = AddConnDisplayText(actrans, oEntity, InternalName, macro, vTextSize, True)
                                PublicFunctions.AddDisplayTextHandle(oEntity, displayTextID)
                                MultilineStr &= DispPropStr
                            End If
                        ElseIf currDispPropColl.Contains(InternalName) Then
                            MultilineStr &= DispPropStr
                            If UpdateDefinition Then
                                UpdateDisplayText(oEntity, InternalName, macro)
                            End If
                            currDispPropColl.Remove(InternalName)
                        Else
                            MultilineStr &= DispPropStr
                            currDispTextColl.Remove(InternalName)
                        End If
                    Next

                    ' Visible properties that the library no longer lists keep their old
                    ' definitions and are placed after the library-ordered entries. VB Collection
                    ' indices start at 1.
                    For j = 1 To currDispPropColl.Count
                        MultilineStr &= currDispPropColl.Item(j)
                    Next

                    ' Example: library rows A and B, stored visible A and stored hidden C. With
                    ' deleteUnused the result holds A, plus B if addNew is set, and C goes to
                    ' DeleteDisplayPropertyText. Without deleteUnused, C is also kept, after A and
                    ' B.
                    If deleteUnused Then
                        'delete displaytext if the property is removed from libray
                        For j = 1 To currDispTextColl.Count
                            ' Each stored entry is a complete DisplayProperty element string, so
                            ' it is parsed back to read its InternalName.
                            ' DeleteDisplayPropertyText opens its own transaction, nested inside
                            ' actrans.
                            DeleteDisplayPropertyText(XElement.Parse(CStr(currDispTextColl.Item(j))).Attribute("InternalName").Value, oEntity)
                        Next
                    Else
                        'put whatever left in currDispTextColl
                        For j = 1 To currDispTextColl.Count
                            MultilineStr &= currDispTextColl.Item(j)
                        Next
                    End If
                    MultilineStr &= "</DisplayProperties>"

                    ' The complete merged string replaces the Xrecord data as a whole; nothing is
                    ' merged at the Xrecord level.
                    Dim buffer As ResultBuffer = PublicFunctions.GetBufferFromString(MultilineStr, "DisplayProperty")

                    ' The polyline was opened ForWrite above, so the first branch is the normal
                    ' path.
                    If oEntity.ExtensionDictionary.IsNull Then
                        If oEntity.IsWriteEnabled Then
                            oEntity.CreateExtensionDictionary()
                        Else
                            oEntity.UpgradeOpen()
                            oEntity.CreateExtensionDictionary()
                            oEntity.DowngradeOpen()
                        End If
                    End If
                    ' The dictionary is fetched again because the earlier lookup may have failed,
                    ' or the dictionary may only just have been created.
                    oExtensionDictionary = actrans.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
                    Try
                        displayText = oExtensionDictionary.GetAt("DisplayProperty")
                        oXRecord = actrans.GetObject(displayText, OpenMode.ForRead)
                        oXRecord.UpgradeOpen()
                        oXRecord.Data = buffer
                        oXRecord.DowngradeOpen()
                    Catch ex As Exception
                        ' When no "DisplayProperty" entry exists, a new Xrecord is stored under
                        ' that key and registered with the transaction so that it is committed
                        ' with it.
                        oXRecord = New Xrecord
                        oXRecord.Data = buffer
                        oExtensionDictionary.UpgradeOpen()
                        oExtensionDictionary.SetAt("DisplayProperty", oXRecord)
                        oExtensionDictionary.DowngradeOpen()
                        actrans.AddNewlyCreatedDBObject(oXRecord, True)
                    End Try

                    actrans.Commit()
                    Return True

                Catch ex As Exception
                    actrans.Abort()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Remove Text Handle from Line
    ''' </summary>
    ''' <param name="ConLine"></param>
    ''' <remarks></remarks>
    Public Sub RemoveAllDisplayTextHandlesFromLine(ConLine As Polyline)
        ' Rewrites the line's "VESTHyDraw" XData with every DisplayText element removed; the
        ' display text objects themselves are not erased. ConLine must already be open. Any
        ' failure, such as XData that is not valid XML, is swallowed.
        Try
            Dim oResultBuffer As ResultBuffer = ConLine.GetXDataForApplication("VESTHyDraw")
            If oResultBuffer IsNot Nothing Then
                Dim str As String = PublicFunctions.GetStrFromBuffer(oResultBuffer)
                Dim xDoc As XDocument = XDocument.Parse(str)
                ' All DisplayText elements are removed. When there is none, the XData is written
                ' back with the same content.
                xDoc.Descendants("DisplayText").Remove()
                str = xDoc.ToString
                Dim Newbuffer As ResultBuffer = PublicFunctions.GetBufferFromString(str, "VESTHyDraw")
                ' The write mode is raised only when needed and then restored, so the caller gets
                ' the line back in the same open mode.
                If ConLine.IsWriteEnabled Then
                    ConLine.XData = Newbuffer
                Else
                    ConLine.UpgradeOpen()
                    ConLine.XData = Newbuffer
                    ConLine.DowngradeOpen()
                End If
            End If
        Catch ex As Exception
            'do not do anything
        End Try
    End Sub
    ''' <summary>
    ''' This method deletes the display text for a particular display property
    ''' </summary>
    ''' <param name="PropertyInternalName"></param>
    ''' <param name="Conline"></param>
    ''' <remarks></remarks>
    Public Sub DeleteDisplayPropertyText(ByVal PropertyInternalName As String, ByVal Conline As Polyline)
        ' Nothing is erased here. The MText whose handle is stored on the line has its contents
        ' regenerated through GetVisiblePropValueString with the property's internal name and
        ' False. Any exception aborts this method's own transaction, and the caller sees no error.
        Using oTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
            Try
                Dim DisplayPropTextHandle As String = PublicFunctions.GetDisplayTextHandle(Conline)
                Dim DisplayTextID As ObjectId = PublicFunctions.GetObjectIDFromHandle(DisplayPropTextHandle)
                If Not DisplayTextID.IsNull And Not DisplayTextID.IsErased Then
                    Dim oDispText As MText = oTrans.GetObject(DisplayTextID, OpenMode.ForRead)
                    IsExplodedCon(oDispText, Conline, oTrans)
                    Dim LineHandle As String = PublicFunctions.GetLineHandleOfDisplayText(oDispText)
                    ' The text is changed only if it points back to this line, compared as the
                    ' decimal string of the line's handle value, so text linked to another line is
                    ' left alone.
                    If LineHandle = Conline.Handle.Value.ToString Then
                        oDispText.UpgradeOpen()
                        Dim oNewContents As String = GetVisiblePropValueString(Conline, PropertyInternalName, False, oDispText, oTrans)
                        oDispText.Contents = oNewContents
                        UpdateOtherDisplayText(oDispText, Conline)
                        oDispText.DowngradeOpen()
                    End If
                    oDispText.Dispose()
                End If
                oTrans.Commit()
            Catch ex As Exception
                oTrans.Abort()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' This method returns true if the passed PropertyInternalName is exist in the xmlString
    ''' </summary>
    ''' <param name="InternalName"></param>
    ''' <param name="oXMLStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsPropertyExistinXML(ByVal InternalName As String, ByVal oXMLStr As String) As Boolean
        ' Expects a definition still being built, with the opening tag and elements but no closing
        ' tag, so "</DisplayProperties>" is appended before parsing. An empty string returns
        ' False, and parse errors are swallowed.
        If oXMLStr <> String.Empty Then
            oXMLStr &= "</DisplayProperties>"
            Dim xDoc As XmlDocument = New XmlDocument
            Dim CurDisplayPropertiesXML As New XmlDocument
            Try
                CurDisplayPropertiesXML.LoadXml(oXMLStr)
            Catch ex As Exception
            End Try
            If CurDisplayPropertiesXML.ChildNodes.Count > 0 Then
                ' Matching is exact and case-sensitive against the InternalName of each child of
                ' the first node. For example, "<DisplayProperties><DisplayProperty
                ' InternalName=\"A\" ...>...</DisplayProperty>" checked for "A" gives True.
                For j = 0 To CurDisplayPropertiesXML.ChildNodes.Item(0).ChildNodes.Count - 1
                    If InternalName = CurDisplayPropertiesXML.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("InternalName").Value Then
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Get Formatted DispPropertyValue
    ''' </summary>
    ''' <param name="PropStrXml"></param>
    ''' <param name="PropInternalName"></param>
    ''' <param name="ConnTypeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDispPropValue(ByRef PropStrXml As String, ByVal PropInternalName As String, ByVal ConnTypeID As Integer, oUnit As Object,
                                              ByVal ConnPropertiesStr As String) As String
        ' Produces two outputs. It appends one <Property> element per row to PropStrXml, which is
        ' ByRef so the caller's string grows, and it returns the concatenated display text.
        Dim oPrefix As String
        Dim PropertyVal As String = String.Empty
        Dim oSuffix As String
        Dim oUnitstr As String = String.Empty
        Dim pmUnit As String = String.Empty
        Dim altUnit As String = String.Empty
        Dim showUnit As Boolean
        Dim isDesignProperty As Boolean
        Dim oPropInternalName As String
        Dim resultStr As String = String.Empty

        ' Load failures are swallowed here, leaving ObjSettingsutility as it was.
        Try
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
        Catch ex As Exception

        End Try


        ' The data interface created here is disposed in Finally even when a lookup throws.
        ' Exceptions are not caught and reach the caller, where RefreshDisplayProperty aborts its
        ' transaction.
        Dim oConnLineData As New HyDrawCAD_DataInterface.ConnectionLineData
        Try
        Dim dtDispProps As System.Data.DataTable = oConnLineData.GetDisplayPropertyInfo(ConnTypeID)

        For Each row As System.Data.DataRow In dtDispProps.Rows
            isDesignProperty = row.Item("isDesignProperty")
            Dim PropID As Integer = row.Item("PropertyID")
            Dim propIndex As Integer = row.Item("PropIndex")
            showUnit = row.Item("ShowUnit")

            If Not IsDBNull(row.Item("Prefix")) Then
                oPrefix = row.Item("Prefix")
            Else
                oPrefix = String.Empty
            End If

            If Not IsDBNull(row.Item("Suffix")) Then
                oSuffix = row.Item("Suffix")
            Else
                oSuffix = String.Empty
            End If

            Dim oUnitcatID As Integer

            ' A model property's value is read from the "ModelData" section of the connection's
            ' property XML, and a design property's value from "DesignData". The unit category
            ' comes from the matching table.
            If isDesignProperty = False Then
                oPropInternalName = oConnLineData.GetPropertyInternalName(PropID)
                PropertyVal = GetPropValueFromInternalName(ConnPropertiesStr, oPropInternalName, "ModelData") 'also a function to get the property value from the multilinestring
                oUnitcatID = oConnLineData.GetPropertyUnitCategoryID(oPropInternalName)
            Else
                oPropInternalName = oConnLineData.GetDesignPropertyInternalName(PropID)
                PropertyVal = GetPropValueFromInternalName(ConnPropertiesStr, oPropInternalName, "DesignData")
                oUnitcatID = oConnLineData.GetDesignPropertyUnitCategoryID(oPropInternalName)
            End If
            'add unit here
            Dim primaryUnit As String = PublicFunctions.GetUnitForInsertSymbol(oUnitcatID, pmUnit, True, ObjSettingsutility.DrawingUnit, ObjHyDrawUnits)
            Dim alternateUnit As String = PublicFunctions.GetUnitForInsertSymbol(oUnitcatID, altUnit, False, ObjSettingsutility.DrawingUnit, ObjHyDrawUnits)
            oUnitstr = primaryUnit
            Dim DispPropStr As String = String.Empty
            DispPropStr &= "<Property"
            DispPropStr &= " PropertyName = """ & oPropInternalName & """"
            DispPropStr &= " InternalName = """ & oPropInternalName & """"
            ' Prefix and suffix are escaped for the XML attributes, while the display text below
            ' uses the raw values.
            If Not IsDBNull(row.Item("Prefix")) Then
                DispPropStr &= " Prefix = """ & ReplaceSpecialCharatersInXmlString(row.Item("Prefix")) & """"
            Else
                DispPropStr &= " Prefix = """ & String.Empty & """"
            End If
            If Not IsDBNull(row.Item("Suffix")) Then
                DispPropStr &= " Suffix = """ & ReplaceSpecialCharatersInXmlString(row.Item("Suffix")) & """"
            Else
                DispPropStr &= " Suffix = """ & String.Empty & """"
            End If
            DispPropStr &= " Unit = """ & oUnitstr & """"
            DispPropStr &= " UnitCategory = """ & oUnitcatID & """"
            DispPropStr &= " PrimaryUnit = """ & primaryUnit & """"
            DispPropStr &= " PmUnitInternalName = """ & pmUnit & """"
            DispPropStr &= " AlternateUnit = """ & alternateUnit & """"
            DispPropStr &= " AltUnitInternalName = """ & altUnit & """"
            DispPropStr &= " ShowUnit = """ & row.Item("ShowUnit") & """"
            DispPropStr &= " IsDesignProperty = """ & row.Item("isDesignProperty") & """"
            DispPropStr &= "></Property>"
            PropStrXml &= DispPropStr
            ' Only rows with both an internal name and a value add text; other rows still add XML.
            ' Rows are joined with no separator, so (prefix "D", value "50", no unit) followed by
            ' (prefix "-", value "10", no unit) gives "D50-10".
            If oPropInternalName <> "" Then
                If PropertyVal <> "" Then
                    If oPrefix = "" Then
                        resultStr &= String.Empty
                    Else
                        resultStr &= oPrefix
                    End If

                    'add unit here
                    showUnit = row.Item("ShowUnit")
                    Dim DualUnit As String = ""
                    ' When a primary unit exists, DisplayDualUnit's result replaces the raw value.
                    ' If it returns an empty string, only the prefix and suffix remain.
                    If primaryUnit <> String.Empty Then
                        DualUnit = DisplayDualUnit(PropertyVal, primaryUnit, alternateUnit, pmUnit, altUnit, showUnit)
                        If DualUnit <> "" Then
                            resultStr &= DualUnit
                        End If

                    Else
                        resultStr &= PropertyVal
                    End If


                    resultStr &= oSuffix
                End If
            End If
        Next
        Finally
            oConnLineData.Dispose()
            oConnLineData = Nothing
        End Try
        Return resultStr
    End Function

    Public Sub SaveDisplayProperties(ByRef oEntity As Polyline, ByVal LineType As String, Optional oHyDrwDataIntrfc As HyDrawCAD_DataInterface.ConnectionLineData = Nothing)
        ' A data interface passed in by the caller is left open. One created here is disposed
        ' right after the two queries, before the XML is built.
        Dim ownDataIntrfc As Boolean = oHyDrwDataIntrfc Is Nothing
        If oHyDrwDataIntrfc Is Nothing Then
            oHyDrwDataIntrfc = New HyDrawCAD_DataInterface.ConnectionLineData
        End If
        Dim multilineStr As String
        ' The first table lists the line type's display properties, with column 0 as ID, column 1
        ' as internal name and column 2 as display name. The second table holds their property
        ' details, linked by DisplayPropID.
        Dim dtDispPropInfo As System.Data.DataTable = oHyDrwDataIntrfc.GetConnectionDisplayPropertiesPhysicalConnectionChanged(LineType)
        Dim DispPropInfoWithPropDetail As System.Data.DataTable = oHyDrwDataIntrfc.GetDisplayPropertyInfoWithPropDetails(dtDispPropInfo)
        If ownDataIntrfc Then oHyDrwDataIntrfc.Dispose()
        'save to XData
        Dim oTrans As Transaction
        Dim pmUnitName As String
        Dim altUnitName As String
        Try
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
        Catch ex As Exception

        End Try
        ' Unlike RefreshDisplayProperty, this builds the whole definition from the library without
        ' reading the stored one, and it touches no display text. Its Property elements carry
        ' DisplayName instead of PropertyName.
        multilineStr = "<DisplayProperties>"
        For i = 0 To dtDispPropInfo.Rows.Count - 1
            multilineStr &= "<DisplayProperty"
            Dim InternalName As String = dtDispPropInfo.Rows(i)(1)
            Dim oDispPropName As String = dtDispPropInfo.Rows(i)(2)
            multilineStr &= " InternalName = """ & InternalName & """"
            multilineStr &= " DisplayName = """ & ReplaceSpecialCharatersInXmlString(oDispPropName) & """"
            multilineStr &= ">"

            ' The filter compares DisplayPropID with column 0 as a quoted literal. A display
            ' property with no matching rows produces an empty DisplayProperty element.
            Dim oDispPropData As System.Data.DataRow() = DispPropInfoWithPropDetail.Select("DisplayPropID ='" & dtDispPropInfo.Rows(i)(0) & "'")
            For Each Prow As System.Data.DataRow In oDispPropData
                multilineStr &= "<Property"

                Dim iPropindex As Integer = Prow("PropIndex")
                Dim isdesignprop As Boolean = Prow("isDesignProperty")

                Dim InternalPropName As String
                Dim DispPropertyName As String
                Dim oUnitCatID As Integer
                Dim oPrimayUnitName As String

                ' Model and design properties keep their name and unit category in different
                ' columns of the detail row.
                If Not isdesignprop Then
                    InternalPropName = Prow("InternalName")
                    DispPropertyName = Prow("DisplayName")
                    oUnitCatID = Prow("UnitCategory")
                Else
                    InternalPropName = Prow("DesignInternalName")
                    DispPropertyName = Prow("DesignDispName")
                    oUnitCatID = Prow("DesignUnitCat")
                End If
                ' This call and the PrimaryUnit call below are identical. pmUnitName is passed to
                ' each of them, and altUnitName is passed to the alternate-unit call.
                oPrimayUnitName = PublicFunctions.GetUnitForInsertSymbol(oUnitCatID, pmUnitName, True, ObjSettingsutility.DrawingUnit, ObjHyDrawUnits)

                multilineStr &= " DisplayName = """ & ReplaceSpecialCharatersInXmlString(DispPropertyName) & """"
                multilineStr &= " InternalName = """ & InternalPropName & """"

                If Not IsDBNull(Prow("Prefix")) Then
                    multilineStr &= " Prefix = """ & ReplaceSpecialCharatersInXmlString(Prow("Prefix")) & """"
                Else
                    multilineStr &= " Prefix = """ & String.Empty & """"
                End If

                If Not IsDBNull(Prow("Suffix")) Then
                    multilineStr &= " Suffix = """ & ReplaceSpecialCharatersInXmlString(Prow("Suffix")) & """"
                Else
                    multilineStr &= " Suffix = """ & String.Empty & """"
                End If

                multilineStr &= " Unit = """ & oPrimayUnitName & """"
                multilineStr &= " UnitCategory = """ & oUnitCatID & """"
                multilineStr &= " ShowUnit = """ & Prow("ShowUnit") & """"
                multilineStr &= " PrimaryUnit = """ & PublicFunctions.GetUnitForInsertSymbol(oUnitCatID, pmUnitName, True, ObjSettingsutility.DrawingUnit, ObjHyDrawUnits) & """"
                multilineStr &= " PmUnitInternalName = """ & pmUnitName & """"


                multilineStr &= " AlternateUnit = """ & PublicFunctions.GetUnitForInsertSymbol(oUnitCatID, altUnitName, False, ObjSettingsutility.DrawingUnit, ObjHyDrawUnits) & """"
                multilineStr &= " AltUnitInternalName = """ & altUnitName & """"

                multilineStr &= " IsDesignProperty = """ & Prow("isDesignProperty") & """"

                multilineStr &= "></Property>"
            Next
            multilineStr &= "</DisplayProperty>"
        Next
        multilineStr &= "</DisplayProperties>"

            ' The transaction starts outside the Try, so a failure in starting it or in
            ' registering "DisplayProperty" is not caught here.
            oTrans = acDocument.Database.TransactionManager.StartTransaction
            PublicFunctions.RegisterApplication(oTrans, "DisplayProperty")
        Try

            Dim PropDispResBuffer As ResultBuffer = PublicFunctions.GetBufferFromString(multilineStr, "DisplayProperty")
            ' oEntity must already be open in the caller's transaction, since UpgradeOpen is
            ' called on it directly without checking its write state.
            If oEntity.ExtensionDictionary.IsNull Then
                oEntity.UpgradeOpen()
                oEntity.CreateExtensionDictionary()
                oEntity.DowngradeOpen()
            End If
            Dim oExtensionDictionary As DBDictionary = oTrans.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
            Dim oXRecord As Xrecord
            Dim displayText As ObjectId
            ' An existing "DisplayProperty" Xrecord gets the new data; if the lookup throws, a new
            ' Xrecord is created and stored under that key.
            Try
                displayText = oExtensionDictionary.GetAt("DisplayProperty")
                oXRecord = oTrans.GetObject(displayText, OpenMode.ForRead)
                oXRecord.UpgradeOpen()
                oXRecord.Data = PropDispResBuffer
                oXRecord.DowngradeOpen()
            Catch ex As Exception
                oXRecord = New Xrecord
                oXRecord.Data = PropDispResBuffer
                oExtensionDictionary.UpgradeOpen()
                oExtensionDictionary.SetAt("DisplayProperty", oXRecord)
                oExtensionDictionary.DowngradeOpen()
                oTrans.AddNewlyCreatedDBObject(oXRecord, True)
            End Try
            oTrans.Commit()
        Catch ex As Exception
            ' Any failure aborts, so nothing is written. Finally disposes the transaction on both
            ' paths.
            oTrans.Abort()
        Finally
            oTrans.Dispose()
        End Try


    End Sub
End Class
