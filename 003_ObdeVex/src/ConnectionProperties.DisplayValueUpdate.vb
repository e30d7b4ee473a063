' Keeps the text shown beside connection polylines in step with their property values.
' UpdateDisplayPropertyValue rebuilds display strings for a polyline and for the polyline
' FindMatchingHandle returns. It does this through UpdateDisplayPropertyValueCopy, which reads
' display groups from XML in the polyline's "DisplayProperty" xrecord and fills each field from
' model or design data, formatting Double values with DisplayDualUnit. UpdateDispXData and
' UpdateDispXDataNew push a single value into the xdata of linked MText, either by following a
' stored handle or by scanning model space. GetXmlString builds the XML that describes a
' connection's internal, model and design properties, and AddXRecordData stores a buffer under the
' "VESTHyDraw" key of an entity's extension dictionary.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.Xml
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Data
Imports System.Linq
Imports HyDrawSystem
Imports HyDrawCAD_DataInterface
Imports ObdeVex.PublicFunctions
Imports HyDrawCAD_ObjectsManager
Imports System.Globalization
Imports HyDrawCAD_InsertSymbol
Imports System.Runtime.InteropServices

Partial Public Class ConnectionProperties

#Region "--------Variables---------"

    'Private Variables Defination for holding the variables values
#Region "UnitSetting variable declaration"

#End Region

#End Region
    ''' <summary>
    ''' Finds the MText linked to the polyline through the handle from GetDisplayTextHandle and
    ''' writes one value into its xdata. It works inside the caller's transaction and does not
    ''' commit it. A linked object that is not MText, and any exception, are silently skipped.
    ''' </summary>
    Private Sub UpdateDispXData(ByVal acLine As Polyline, ByVal InternalName As String, ByVal oValue As String, ByVal acTrans As Transaction)


        Dim _ConnectionDisplayHandle As String = GetDisplayTextHandle(acLine)
        Dim DisplayOBJID As ObjectId = ObdeVex.PublicFunctions.GetObjectIDFromHandle(_ConnectionDisplayHandle)
        ' Erased texts still have a non-null id, so both checks are needed before GetObject is
        ' asked for the object.
        If DisplayOBJID.IsNull = False And DisplayOBJID.IsErased = False Then
            Try
                Dim objm = acTrans.GetObject(DisplayOBJID, OpenMode.ForRead)
                If TypeOf objm Is MText Then
                    Dim oText As MText = CType(objm, MText)
                    UpdateValueXDataInDisplayText(oText, InternalName, oValue, acTrans, False)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Instead of following one stored handle, scans every entity in model space and updates each
    ''' MText whose recorded line handle matches this polyline, so several texts can be updated in
    ''' one call. It takes the document lock itself but uses the caller's transaction, and its cost
    ''' grows with the size of model space.
    ''' </summary>
    Public Sub UpdateDispXDataNew(ByVal Conline As Polyline, ByVal InternalName As String, ByVal oValue As String, ByVal acTrans As Transaction)
        Dim DBObjectEraseCollection As New ObjectIdCollection
        Dim DBObjectUnEraseCollection As New ObjectIdCollection
        Using DbLock As DocumentLock = acDocument.LockDocument
            Try
                'Get the Block Table
                Dim bt As BlockTable = CType(acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead), BlockTable)
                'Get the ModelSpace of the BlockTable
                Dim btr As BlockTableRecord = CType(acTrans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)

                Dim btrenum As BlockTableRecordEnumerator = btr.GetEnumerator()
                While btrenum.MoveNext()

                    ' Every model-space object is opened for read, not only MText, because the
                    ' type is tested only after opening.
                    Dim acEntity As Entity = CType(acTrans.GetObject(btrenum.Current(), OpenMode.ForRead), Entity)
                    If TypeOf acEntity Is MText Then


                        Dim acTextObjm As MText = CType(acEntity, MText)
                        Dim sOwnerHandle As String = acTextObjm.Handle.Value()
                        ' Handles are compared as strings. Handle.Value is a Long, so a handle
                        ' with value &H2A becomes "42" rather than "2A", and the stored line
                        ' handle must use the same decimal form to match.
                        Dim sLineHandle As String = GetLineHandleOfDisplayText(acTextObjm)

                        ' A text matches if its line handle equals either the value from
                        ' oEntOriginalHandle for this polyline or the polyline's current handle,
                        ' so texts tied through either handle are updated.
                        Dim sCurrentLineHandle As String = CStr(oEntOriginalHandle(Conline))
                        If sLineHandle = sCurrentLineHandle Or sLineHandle = Conline.Handle.Value.ToString Then
                            UpdateValueXDataInDisplayText(acTextObjm, InternalName, oValue, acTrans, False)
                        End If

                    End If
                End While
            Catch ex As Exception

            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Refreshes display text for the given object first, then for the associated polyline, and
    ''' finally notifies HyDrawObjectsManager about that polyline. Each
    ''' UpdateDisplayPropertyValueCopy call runs in its own transaction, so the first update stays
    ''' committed even if the second fails.
    ''' </summary>
    Public Sub UpdateDisplayPropertyValue(ByVal oConnectionData As HyDrawSystem.Connection, ByVal SymbolId As ObjectId)

        UpdateDisplayPropertyValueCopy(oConnectionData, SymbolId)
        Dim assoConnline As Polyline = FindMatchingHandle(SymbolId)
        ' A null id means there is no associated polyline, and only the first refresh takes place.
        If assoConnline.ObjectId.IsNull = False Then

            UpdateDisplayPropertyValueCopy(oConnectionData, assoConnline.ObjectId)
            HyDrawObjectsManager.UpdateActiveHyDrawSystem(assoConnline.ObjectId, Nothing, Nothing)

        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the display strings for one polyline from the XML stored in its "DisplayProperty"
    ''' xrecord. It opens its own document lock and transaction, commits on success and aborts on
    ''' any exception. SymbolId must refer to a Polyline; otherwise the cast fails and the
    ''' transaction is aborted.
    ''' </summary>
    Public Sub UpdateDisplayPropertyValueCopy(ByVal oConnectionData As HyDrawSystem.Connection, ByVal SymbolId As ObjectId)
        Dim oDispProp As DisplayProperties = New DisplayProperties
        Dim xRecordBuffer As ResultBuffer = Nothing
        Dim primaryString As String = String.Empty
        Dim InternalName As String

        Using acDocument.LockDocument()
            Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction

                Try
                    Dim objLine As Polyline = CType(acTrans.GetObject(SymbolId, OpenMode.ForWrite), Polyline)

                    If objLine.ExtensionDictionary.IsNull = True Then
                        xRecordBuffer = Nothing
                    End If

                    Dim returnDict As DBDictionary
                    returnDict = CType(acTrans.GetObject(objLine.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

                    Dim returnXRec As Xrecord
                    Dim ObjectOfXrd As ObjectId

                    ' A missing "DisplayProperty" key makes GetAt throw. The catch leaves the
                    ' buffer as Nothing instead of letting the exception abort the transaction.
                    Try
                        ObjectOfXrd = returnDict.GetAt("DisplayProperty")
                        returnXRec = acTrans.GetObject(ObjectOfXrd, OpenMode.ForRead)
                        xRecordBuffer = returnXRec.Data
                    Catch
                        xRecordBuffer = Nothing
                    End Try

                    Dim oDisplayPropertString As String = String.Empty

                    primaryString = GetStrFromBuffer(xRecordBuffer)

                    ' An empty string means no display definition exists. The transaction is still
                    ' committed, with nothing changed.
                    If primaryString <> String.Empty Then

                        Dim xmlDoc As XmlDocument = New XmlDocument
                        ' Parse errors are swallowed, and processing continues only if the
                        ' document ended up with child nodes.
                        Try
                            xmlDoc.LoadXml(primaryString)
                        Catch ex As Exception

                        End Try

                        If xmlDoc.ChildNodes.Count > 0 Then
                            Dim Node As XmlNode = Nothing

                            ' The layout expected here is as follows: the first child of the
                            ' document is the root, each child of the root is a display group with
                            ' InternalName and DisplayName attributes, and each child of a group
                            ' is a field. Item(0) is taken as the root, so the stored text must
                            ' not begin with an XML declaration or comment.
                            For cls = 0 To xmlDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                                InternalName = xmlDoc.ChildNodes.Item(0).ChildNodes.Item(cls).Attributes("InternalName").Value
                                Dim DisplayName As String = xmlDoc.ChildNodes.Item(0).ChildNodes.Item(cls).Attributes("DisplayName").Value
                                ' The text variable is reset only inside this branch. A group that
                                ' fails this test therefore reaches UpdateDisplayText carrying the
                                ' previous group's text, or an empty string if it is the first
                                ' group.
                                If xmlDoc.ChildNodes.Item(0).ChildNodes.Item(cls).Attributes.Item(0).HasChildNodes = True Then
                                    oDisplayPropertString = String.Empty

                                    For Cnt = 0 To xmlDoc.ChildNodes.Item(0).ChildNodes.Item(cls).ChildNodes.Count - 1
                                        Node = xmlDoc.ChildNodes.Item(0).ChildNodes.Item(cls).ChildNodes.Item(Cnt)
                                        Dim FieldInternalName As String = Node.Attributes("InternalName").Value
                                        Dim oCompField As String = String.Empty
                                        Dim oDataType As PropertySpec.EnumDataType
                                        ' IsDesignProperty, read as "True" or "False", chooses
                                        ' between DesignData and ModelData. If the property is
                                        ' missing from the chosen set, oCompField stays empty and
                                        ' the whole field, including its prefix and suffix, is
                                        ' left out.
                                        If Not CType(Node.Attributes("IsDesignProperty").Value, Boolean) Then
                                            If oConnectionData.ModelData.PropertyExists(FieldInternalName) Then
                                                oCompField = oConnectionData.ModelData.Item(FieldInternalName).Value
                                                ''Model Properties
                                                oDataType = oConnectionData.ModelData.Item(FieldInternalName).Datatype
                                            End If
                                        Else
                                            If oConnectionData.DesignData.PropertyExists(FieldInternalName) Then
                                                oCompField = oConnectionData.DesignData.Item(FieldInternalName).Value
                                                ''Design Properties
                                                oDataType = oConnectionData.DesignData.Item(FieldInternalName).Datatype
                                            End If
                                        End If

                                        ' Fields are joined with no separator, so any spacing must
                                        ' come from Prefix and Suffix. For example, Prefix "D=",
                                        ' Double value "100", ShowUnit True, PrimaryUnit "mm",
                                        ' dual units off and Suffix ";" give "D=100 mm;".
                                        If oCompField <> "" Then
                                            oDisplayPropertString = oDisplayPropertString & Node.Attributes("Prefix").Value
                                            Dim ShowUnit As Boolean = (CType(Node.Attributes("ShowUnit").Value, Boolean))
                                            Dim PrimaryUnit As String = Node.Attributes("PrimaryUnit").Value
                                            Dim AlternativeUnit As String = Node.Attributes("AlternateUnit").Value

                                            Dim sREsult As String = ""
                                            ' Only Double values pass through DisplayDualUnit;
                                            ' other types are appended as they are. If
                                            ' DisplayDualUnit returns an empty string, only the
                                            ' prefix and suffix appear for that field.
                                            If oDataType = HyDrawSystem.PropertySpec.EnumDataType.Double Then
                                                sREsult = DisplayDualUnit(oCompField, PrimaryUnit, AlternativeUnit, Node.Attributes("PmUnitInternalName").Value, Node.Attributes("AltUnitInternalName").Value, ShowUnit)
                                                If sREsult <> "" Then
                                                    oDisplayPropertString = oDisplayPropertString & sREsult
                                                End If
                                            Else
                                                oDisplayPropertString = oDisplayPropertString & oCompField
                                            End If

                                            oDisplayPropertString = oDisplayPropertString & Node.Attributes("Suffix").Value

                                        End If


                                    Next
                                End If

                                ' Called once for each group, keyed by the group's InternalName,
                                ' so each group updates its own piece of text.
                                UpdateDisplayText(objLine, InternalName, oDisplayPropertString)
                            Next
                        End If
                        xmlDoc = Nothing
                    End If


                    ' Reached even when no group was processed, in which case nothing has changed.
                    acTrans.Commit()
                Catch ex As Exception
                    acTrans.Abort()

                End Try
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Formats a numeric value with its primary unit, and adds the converted alternate value when
    ''' the DisplayDualUnit setting is on. The settings are read once into ObjSettingsutility and
    ''' reused on later calls. Empty input returns an empty string. An exception returns whatever
    ''' ProcessedString held at that moment, which is empty if the failure came before any
    ''' assignment.
    ''' </summary>
    Private Function DisplayDualUnit(ByVal DisplayValue As String, ByVal PrimaryUnit As String, ByVal AlternateUnit As String, ByVal PmUnitInternalNAme As String, ByVal AltUnitInternalNAme As String, ByVal ShowUnit As Boolean) As String
        If DisplayValue <> String.Empty Then
            Dim ProcessedString As String = String.Empty
            Dim oUnit As HyDraw_UnitConverter.HyDrawUnit = New HyDraw_UnitConverter.HyDrawUnit()
            Try
                If ObjSettingsutility Is Nothing Then
                    ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
                End If
                If ObjSettingsutility.DisplayDualUnit = True Then
                    ' Is compares references, so this branch runs only when AlternateUnit is the
                    ' String.Empty instance itself. An empty string created elsewhere takes the
                    ' conversion branch instead.
                    If AlternateUnit Is String.Empty Then
                        If ShowUnit Then
                            ProcessedString = DisplayValue & " " & PrimaryUnit
                        Else
                            ProcessedString = DisplayValue
                        End If
                    Else
                        ' With value "100", PrimaryUnit "mm", AlternateUnit " in " and converted
                        ' value c, the result is "100 mm (c in)" when ShowUnit is on and "100 (c)"
                        ' when it is off. Only AlternateUnit is trimmed.
                        Dim _ConvertedValue As String = oUnit.GetConvertedValue(DisplayValue, PmUnitInternalNAme, AltUnitInternalNAme)
                        If ShowUnit Then
                            ProcessedString = DisplayValue & " " & PrimaryUnit & " (" & _ConvertedValue & " " & AlternateUnit.Trim & ")"
                        Else
                            ProcessedString = DisplayValue & " (" & _ConvertedValue & ")"
                        End If
                    End If
                Else
                    ' With dual units off, the result is "100 mm" or just "100", depending on
                    ' ShowUnit.
                    If ShowUnit Then
                        ProcessedString = DisplayValue & " " & PrimaryUnit
                    Else
                        ProcessedString = DisplayValue
                    End If
                End If

            Catch ex As Exception

            End Try
            oUnit = Nothing
            Return ProcessedString
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Stores BufferIn under "VESTHyDraw" in the entity's extension dictionary, creating the
    ''' dictionary and the xrecord when they are missing. Write access is upgraded and then
    ''' downgraded around each change, so the objects are left open for read. Every failure is
    ''' swallowed, and committing is left to the caller's transaction.
    ''' </summary>
    Friend Shared Sub AddXRecordData(ByVal acTrans As Transaction, ByVal acEntity As Entity, ByVal BufferIn As ResultBuffer)
        Try
            If acEntity.ExtensionDictionary.IsNull = True Then
                acEntity.UpgradeOpen()
                acEntity.CreateExtensionDictionary()
                acEntity.DowngradeOpen()
            End If

            Dim returnDict As DBDictionary = CType(acTrans.GetObject(acEntity.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

            Dim returnXRec As Xrecord

            ' If the xrecord already exists, its data is replaced in place. If the key is missing,
            ' GetAt throws, and the catch creates a new xrecord, adds it to the dictionary and
            ' registers it with the transaction.
            Try
                Dim ObjectOfXrd As ObjectId = returnDict.GetAt("VESTHyDraw")
                returnXRec = CType(acTrans.GetObject(ObjectOfXrd, OpenMode.ForRead), Xrecord)
                returnXRec.UpgradeOpen()
                returnXRec.Data = BufferIn
                returnXRec.DowngradeOpen()

            Catch
                returnXRec = New Xrecord()
                returnXRec.Data = BufferIn
                returnDict.UpgradeOpen()
                returnDict.SetAt("VESTHyDraw", returnXRec)
                returnDict.DowngradeOpen()
                acTrans.AddNewlyCreatedDBObject(returnXRec, True)

            End Try

        Catch

        End Try

    End Sub
    ''' <summary>
    ''' Builds the XML text by string concatenation under a Connection root. The root holds nine
    ''' fixed InternalProperties entries, followed by one Property element per entry in ModelData
    ''' and DesignData. It also replaces displayPropCol with a new, empty Properties collection as a
    ''' side effect.
    ''' </summary>
    Public Function GetXmlString(ByVal ConnectionType As String, ByVal InternalName As String, ByVal Application As String, ByVal oCompData As Properties, ByRef DesignProps As Properties, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType, Optional ByVal LineType As String = "", Optional ByVal ItemID As String = "", Optional ByVal ConnectorType As String = "Pressure") As String
        displayPropCol = New Properties
        Dim oModelproperty As PropertySpec
        Dim sConnectionType As String = GetConnectionTypeInternalName(LineType)

        Dim str As String
        str = "<Connection>"
        str = str & "<InternalProperties>"

        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "InternalName" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & "Internal Name" & Chr(34)
        ' Values passed through ReplaceSpecialCharatersInXmlString are escaped. Application and
        ' the property InternalName attributes are inserted as given, so they must not contain
        ' quotes, ampersands or angle brackets.
        str = str & " Value = " & Chr(34) & ReplaceSpecialCharatersInXmlString(InternalName) & Chr(34)
        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"


        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "ConnectionType" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & GetResManagerObject.GetString("Connector") & Chr(34)
        ' The ConnectionType entry takes its value from LineType, while the Connection entry below
        ' takes the ConnectionType argument.
        str = str & " Value = " & Chr(34) & ReplaceSpecialCharatersInXmlString(LineType) & Chr(34)
        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"

        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "Connection" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & GetResManagerObject.GetString("Connection") & Chr(34)
        str = str & " Value = " & Chr(34) & ReplaceSpecialCharatersInXmlString(ConnectionType) & Chr(34)
        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"

        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "ConnectorType" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & GetResManagerObject.GetString("ConnectorType") & Chr(34)
        str = str & " Value = " & Chr(34) & ReplaceSpecialCharatersInXmlString(ConnectorType) & Chr(34)
        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"


        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "ComponentGroup" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & "Component Group" & Chr(34)
        str = str & " Value = " & Chr(34) & "Connection" & Chr(34)
        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"

        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "Application" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & GetResManagerObject.GetString("Application") & Chr(34)
        str = str & " Value = " & Chr(34) & Application & Chr(34)
        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"


        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "ItemID" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & GetResManagerObject.GetString("Label") & Chr(34)
        If ItemID <> "" Then
            str = str & " Value = " & Chr(34) & ReplaceSpecialCharatersInXmlString(ItemID) & Chr(34)
        Else
            str = str & " Value = " & Chr(34) & String.Empty & Chr(34)
        End If

        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"

        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "Version" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & "Version" & Chr(34)
        ' Version is always the fixed literal "2018", whatever the inputs are.
        str = str & " Value = " & Chr(34) & "2018" & Chr(34)
        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"

        str = str & "<Property"
        str = str & " InternalName = " & Chr(34) & "ConnectorTypeInternalName" & Chr(34)
        str = str & " DisplayName = " & Chr(34) & "ConnectorTypeInternalName" & Chr(34)
        ' sConnectionType comes from GetConnectionTypeInternalName applied to LineType, not from
        ' the ConnectorType argument.
        str = str & " Value = " & Chr(34) & ReplaceSpecialCharatersInXmlString(sConnectionType) & Chr(34)
        str = str & " SortKey = " & Chr(34) & String.Empty & Chr(34)
        str = str & " DataType = " & Chr(34) & String.Empty & Chr(34)
        str = str & "></Property>"
        ' Both variables are passed to GetUnitForInsertSymbol before they are written out. The
        ' unit internal-name attributes therefore carry whatever value that call leaves in them,
        ' and the variables are shared across all properties in both loops.
        Dim sPrimaryUnit As String = String.Empty
        Dim sAlternateUnit As String = String.Empty

        str = str & "</InternalProperties>"

        str = str & "<ModelData>"
        If Not oCompData Is Nothing Then
            For i = 0 To oCompData.PropertyCount - 1
                oModelproperty = oCompData.Item(i)
                ' A model property named connectiontype, in any letter case, is skipped, so
                ' ConnectionType appears only in InternalProperties.
                If oModelproperty.InternalName.ToLowerInvariant <> "connectiontype" Then
                    str = str & "<Property"
                    str = str & " InternalName = " & Chr(34) & oModelproperty.InternalName & Chr(34)

                    str = str & " DisplayName = " & Chr(34) & ReplaceSpecialCharatersInXmlString(oModelproperty.Name) & Chr(34)

                    str = str & " Value = " & Chr(34) & ReplaceSpecialCharatersInXmlString(oModelproperty.Value) & Chr(34)

                    str = str & " SortKey = " & Chr(34) & CStr(oModelproperty.SortKey) & Chr(34)
                    str = str & " DataType = " & Chr(34) & CStr(oModelproperty.Datatype) & Chr(34)
                    str = str & " UnitCategory = " & Chr(34) & CStr(oModelproperty.UnitCategory) & Chr(34)
                    str = str & " PrimaryUnit = " & Chr(34) & GetUnitForInsertSymbol(oModelproperty.UnitCategory, sPrimaryUnit, True, UnitType, ObjHyDrawUnits) & Chr(34)
                    str = str & " PmUnitInternalName = " & Chr(34) & sPrimaryUnit & Chr(34)
                    str = str & " AlternateUnit = " & Chr(34) & GetUnitForInsertSymbol(oModelproperty.UnitCategory, sAlternateUnit, False, UnitType, ObjHyDrawUnits) & Chr(34)
                    str = str & " AltUnitInternalName = " & Chr(34) & sAlternateUnit & Chr(34)
                    ' Displayable is written through CStr, which gives "True" or "False".
                    str = str & " DisplayInDrawing = " & Chr(34) & CStr(oModelproperty.Displayable) & Chr(34)
                    str = str & "></Property>"
                End If
                oModelproperty = Nothing
            Next
        End If
        str = str & "</ModelData>"

        str = str & "<DesignData>"
        If Not DesignProps Is Nothing Then
            ' DesignData has no name filter; every design property is written. The DesignProps
            ' reference is not reassigned here, even though it is passed ByRef.
            For i = 0 To DesignProps.PropertyCount - 1
                oModelproperty = DesignProps.Item(i)
                str = str & "<Property"

                str = str & " InternalName = " & Chr(34) & oModelproperty.InternalName & Chr(34)

                str = str & " DisplayName = " & Chr(34) & ReplaceSpecialCharatersInXmlString(oModelproperty.Name) & Chr(34)

                str = str & " Value = " & Chr(34) & ReplaceSpecialCharatersInXmlString(oModelproperty.Value) & Chr(34)

                str = str & " SortKey = " & Chr(34) & CStr(oModelproperty.SortKey) & Chr(34)
                str = str & " DataType = " & Chr(34) & CStr(oModelproperty.Datatype) & Chr(34)
                str = str & " UnitCategory = " & Chr(34) & CStr(oModelproperty.UnitCategory) & Chr(34)
                str = str & " PrimaryUnit = " & Chr(34) & GetUnitForInsertSymbol(oModelproperty.UnitCategory, sPrimaryUnit, True, UnitType, ObjHyDrawUnits) & Chr(34)
                str = str & " PmUnitInternalName = " & Chr(34) & sPrimaryUnit & Chr(34)
                str = str & " AlternateUnit = " & Chr(34) & GetUnitForInsertSymbol(oModelproperty.UnitCategory, sAlternateUnit, False, UnitType, ObjHyDrawUnits) & Chr(34)
                str = str & " AltUnitInternalName = " & Chr(34) & sAlternateUnit & Chr(34)
                str = str & " DisplayInDrawing = " & Chr(34) & CStr(oModelproperty.Displayable) & Chr(34)
                str = str & "></Property>"
                oModelproperty = Nothing
            Next
        End If
        str = str & "</DesignData>"
        str = str & "</Connection>"
        Return str
    End Function

End Class
