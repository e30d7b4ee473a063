' Reads and writes the component-data tables (Properties, DesignProperties, DisplayProperties,
' ComponentTypes and related link tables) by building SQL text and running it through shared
' helpers on the class connection oConn. Several "InsertSymbol" builders turn property rows into a
' HyDrawSystem.Properties collection of PropertySpec objects. They fill values from
' custom-property data when a model code or part number resolves to a nonzero ID, and hand ports
' (type "Port" or component ID 0) to ExternalPortData instead. String literals have their single
' quotes doubled, and when UseSQLLibrary is set most of them get the N prefix that marks a Unicode
' literal. A schema check decides whether the migration dialog must be shown, and two lookups read
' empty-cavity data for an application.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.CompilerServices
Imports System
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.ComponentModel.Design
Imports HyDrawSystem
Imports System.Security.Cryptography
Imports HyDrawSystem.ErrorHandling

Partial Public Class ComponentData
    Implements IDisposable

    ''' <summary>
    ''' Inserts one Properties row inside its own transaction on oConn. AllowEdit is stored true,
    ''' DisplayProperty and UserData false, and internalName is written to InternalName,
    ''' InternalFieldName and ExternalFieldName alike. CreateMasterValueTable is spliced into the
    ''' VALUES list without quotes, so the caller must pass text that is already a valid SQL value
    ''' for UseMasterList. A failure to start the transaction, or any failure in the insert, gives
    ''' back an empty DataTable.
    ''' </summary>
    Public Function InsertModelProperty(ByVal internalName As String, ByVal Name As String, ByVal dataTypeID As Integer, ByVal unitID As Integer, ByVal tableName As String, ByVal linkTableName As String, ByVal CreateMasterValueTable As String) As DataTable
        Dim sSql As String
        Dim oTrans As OleDbTransaction = Nothing
        Try
            ' BeginTransaction needs oConn to be open; if it throws, nothing has been sent to the
            ' database and the method leaves before the insert is built.
            oTrans = oConn.BeginTransaction()
        Catch e As Exception
            Return New DataTable
        Finally

        End Try


        Try
            sSql = "Insert Into Properties(InternalName,DisplayName,PropertyDataType,UnitCategory,AllowEdit,DisplayProperty,UserData,InternalFieldName,ExternalFieldName,TableName,LinkedTableName, UseMasterList)"

            ' The two branches build the same VALUES list and differ only in the N prefix on the
            ' display name.
            If UseSQLLibrary Then
                sSql = sSql & " Values(" & AddQuotes(internalName) & ",N" & AddQuotes(Name) & "," & dataTypeID & "," & unitID & ", " & GetBooleanValue(True) & " , " & GetBooleanValue(False) & " , " & GetBooleanValue(False) & " ," & AddQuotes(internalName) & "," & AddQuotes(internalName) & "," & AddQuotes(tableName) & "," & AddQuotes(linkTableName) & "," & CreateMasterValueTable & ")"
            Else
                sSql = sSql & " Values(" & AddQuotes(internalName) & "," & AddQuotes(Name) & "," & dataTypeID & "," & unitID & ", " & GetBooleanValue(True) & " , " & GetBooleanValue(False) & " , " & GetBooleanValue(False) & " ," & AddQuotes(internalName) & "," & AddQuotes(internalName) & "," & AddQuotes(tableName) & "," & AddQuotes(linkTableName) & "," & CreateMasterValueTable & ")"
            End If


            ' The command is bound to oTrans, so the row persists only if the Commit below runs;
            ' any exception routes to the Rollback in the Catch.
            CommandExicuteNonQuery(sSql, oTrans)

            oTrans.Commit()

        Catch e As Exception
            ' After the rollback, the Finally still disposes the transaction, so it is released on
            ' both the success and the failure paths.
            oTrans.Rollback()
            Return New DataTable
        Finally
            oTrans.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Treats the database as migrated when ComponentTypes has a column named IsSubsystems. Only
    ''' the schema of the returned table is checked, never its rows, so an empty ComponentTypes
    ''' table still counts as migrated. The connection is opened here if it is closed. Only
    ''' OleDbException is caught and mapped to False; other exceptions reach the caller.
    ''' </summary>
    Public Function IsDataAlreadyMigratedInCAD2018() As Boolean
        Dim sSql As String = "select * From ComponentTypes"

        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            Dim oTable As DataTable = FillUsingAdapterAndReturnDataTable(sSql, "tempTable")
            If oTable.Columns.Contains("IsSubsystems") Then
                Return True
            Else
                Return False
            End If

        Catch ex As OleDb.OleDbException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True at once when the schema check already passes, without showing a dialog.
    ''' Otherwise it shows FUpdateData modally with oPath, returns False only when that dialog ends
    ''' with Cancel, and returns True for any other result.
    ''' </summary>
    Public Function UpdatetoCAD2018(Optional oPath As String = "") As Boolean
        If IsDataAlreadyMigratedInCAD2018() = False Then
            Dim oBackUpClass As New FUpdateData(oPath)
            If oBackUpClass.ShowDialog() = DialogResult.Cancel Then
                oBackUpClass = Nothing
                Return False
            End If
        End If
        Return True
    End Function
    Public Function InsertComponentGroup(ByVal Name As String, ByVal InternalName As String, ByVal IsHydraulics As Boolean, ByVal IsPhneumatic As Boolean, Optional ByVal IsElectrical As Boolean = False, Optional ByVal IsAccessory As Boolean = False, Optional ByVal IsSubSystem As Boolean = False) As Boolean

        ' Quotes are doubled in both names. This statement adds no N prefix, whatever
        ' UseSQLLibrary says, and the five flags are written in the column order listed.
        Dim sSql As String = "INSERT INTO ComponentTypeGroup (GroupInternalName,GroupDisplayName,IsHydraulic,IsPneumatic,IsElectrical,IsAccessory,IsSubSystems) Values('" & Replace(InternalName, "'", "''") & "','" & Replace(Name, "'", "''") & "'," & GetBooleanValue(IsHydraulics) & "," & GetBooleanValue(IsPhneumatic) & ", " & GetBooleanValue(IsElectrical) & ", " & GetBooleanValue(IsAccessory) & "," & GetBooleanValue(IsSubSystem) & ")"

        ' The helper's Boolean result is passed through unchanged.
        If TransactedCommandExicuteNonQuery(sSql, "", 0, 0) = True Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds a WHERE clause from the names. A single name is matched with "=", and two or more
    ''' with IN. In the multi-name list the first element is always added, while later elements that
    ''' are Nothing or blank are skipped, so {"A", "", "B"} gives InternalName IN ('A','B'). A
    ''' single element must not be Nothing, because Trim is called on it directly.
    ''' </summary>
    Public Function GetPropertyUnitCategoryIDFromInternalName(ByVal InternalName() As String) As DataTable
        Dim sSql As String = "Select InternalName,UnitCategory,DisplayName From Properties where"
        If InternalName.Length = 1 Then
            If Not InternalName(0).Trim = String.Empty Then
                If UseSQLLibrary Then
                    sSql += " InternalName = N'" & Replace(InternalName(0), "'", "''") & "'"
                Else
                    sSql += " InternalName='" & Replace(InternalName(0), "'", "''") & "'"
                End If
            End If
        ElseIf InternalName.Length > 1 Then
            If UseSQLLibrary Then
                sSql = sSql & " InternalName IN (N'" & Replace(InternalName(0), "'", "''") & "'"
            Else
                sSql = sSql & " InternalName IN ('" & Replace(InternalName(0), "'", "''") & "'"
            End If
            For Count As Integer = 1 To InternalName.Length - 1
                If Not InternalName(Count) Is Nothing Then
                    If Not InternalName(Count).Trim = String.Empty Then
                        If UseSQLLibrary Then
                            sSql += ",N'" & Replace(InternalName(Count), "'", "''") & "'"
                        Else
                            sSql += ",'" & Replace(InternalName(Count), "'", "''") & "'"
                        End If
                    End If
                End If
            Next
            sSql += ")"
        End If
        ' An empty array, or a single blank name, leaves the clause ending in "where". Appending
        ' 1=0 keeps the SQL valid and returns a table with the selected columns and no rows.
        If sSql.EndsWith("where") Then sSql += " 1=0"
        Return FillUsingAdapterAndReturnDataTable(sSql, "Properties")
    End Function
    ''' <summary>
    ''' Component ID 0 is treated as a port, and its properties come entirely from ExternalPortData,
    ''' which is disposed before returning. For any other ID, a non-empty modelcode is resolved to
    ''' an ID first. A result of 0, like an empty modelcode, leaves every property value empty.
    ''' </summary>
    Public Function GetPropertiesInsertSymbolByID(ByVal ComponentID As Integer, ByVal ApplicationID As Integer, ByVal unitType As Utilities.EnumUnitType, Optional ByVal modelcode As String = "") As HyDrawSystem.Properties
        Dim oProperties As New HyDrawSystem.Properties
        If ComponentID = 0 Then
            Dim oExtPortData As New ExternalPortData(DataFolderPath, Nothing)
            oProperties = oExtPortData.GetPortPropertiesInsertSymbol(unitType)
            oExtPortData.Dispose()
            oExtPortData = Nothing
            Return oProperties
        End If
        Dim ModelCodeID As Integer
        If modelcode <> "" Then
            ModelCodeID = getModelCodeIDbyModelCodeOrBase(modelcode)
        Else
            ModelCodeID = 0
        End If

        Dim objOneProp As HyDrawSystem.PropertySpec = New HyDrawSystem.PropertySpec
        Dim oTable As DataTable = GetComponentModelProperties(ComponentID)
        ' Each model-property row becomes one PropertySpec. The CBool and CInt conversions throw
        ' if any of these columns holds DBNull, so every row must have them filled.
        For RowNo As Integer = 0 To oTable.Rows.Count - 1
            objOneProp = New HyDrawSystem.PropertySpec
            objOneProp.InternalName = CStr(oTable.Rows(RowNo)("InternalName"))
            objOneProp.Displayable = CBool(oTable.Rows(RowNo)("DisplayProperty"))
            objOneProp.Visible = CBool(oTable.Rows(RowNo)("IsVisible"))
            objOneProp.SortKey = CInt(oTable.Rows(RowNo)("SortKey"))
            objOneProp.Datatype = CInt(oTable.Rows(RowNo)("PropertyDataType"))
            objOneProp.UnitCategory = CInt(oTable.Rows(RowNo)("UnitCategory"))
            objOneProp.Name = CStr(oTable.Rows(RowNo)("DisplayName"))
            'we do this for only custom data components. If we have a catalog component set the value only from the 
            'database
            If Not ModelCodeID = 0 Then
                ' The match is a substring test, so any internal name that contains "ModelCode"
                ' takes the model code passed in rather than a stored custom value.
                If objOneProp.InternalName.Contains("ModelCode") Then
                    objOneProp.Value = modelcode
                Else
                    ' Every other property makes its own lookup by model-code ID and internal
                    ' name, so there is one database call per property row.
                    Dim sCustPropValue As String = GetCustPropDataByModelCodeID(CStr(ModelCodeID), objOneProp.InternalName)
                    objOneProp.Value = sCustPropValue
                End If
            Else
                objOneProp.Value = String.Empty
            End If

            oProperties.AddProperty(objOneProp)
            objOneProp = Nothing

        Next
        Return oProperties
    End Function
    ''' <summary>
    ''' Same mapping as the model-property builders, but for design properties of a component type
    ''' ID, and no Value is set on any spec.
    ''' </summary>
    Public Function GetComponentDesignPropertiesInsertSymbolByID(ByVal compTypeID As Integer, ByVal ApplicationID As Integer, ByVal unitType As Utilities.EnumUnitType) As HyDrawSystem.Properties
        Dim oProperties As New HyDrawSystem.Properties
        Dim objOneProp As HyDrawSystem.PropertySpec = New HyDrawSystem.PropertySpec
        Dim oTable As DataTable = GetComponentDesignProperties(CStr(compTypeID))
        For RowNo As Integer = 0 To oTable.Rows.Count - 1
            objOneProp = New HyDrawSystem.PropertySpec
            objOneProp.InternalName = CStr(oTable.Rows(RowNo)("InternalName"))
            objOneProp.Displayable = CBool(oTable.Rows(RowNo)("DisplayProperty"))
            objOneProp.Visible = CBool(oTable.Rows(RowNo)("IsVisible"))
            objOneProp.SortKey = CInt(oTable.Rows(RowNo)("SortKey"))
            objOneProp.Datatype = CInt(oTable.Rows(RowNo)("PropertyDataType"))
            objOneProp.UnitCategory = CInt(oTable.Rows(RowNo)("UnitCategory"))
            objOneProp.Name = CStr(oTable.Rows(RowNo)("DisplayName"))
            oProperties.AddProperty(objOneProp)
            objOneProp = Nothing

        Next
        Return oProperties
    End Function

    ''' <summary>
    ''' Resolves the type name to a type ID for the application, then loads that type's design
    ''' properties. For real-valued properties the display name gets the default unit for the
    ''' requested unit system in braces: with display name "Pressure" and unit "bar", Name becomes
    ''' "Pressure {bar}". A blank unit name leaves the display name as it is. UnitCategory is read
    ''' only for that lookup and is not stored on the spec.
    ''' </summary>
    Public Function GetComponentDesignProperties(ByVal componentType As String, ByVal ApplicationID As Integer, ByVal unitType As Utilities.EnumUnitType) As HyDrawSystem.Properties
        Dim oProperties As New HyDrawSystem.Properties
        Dim CompTypeID As Integer = GetCompTypeIDFromCompType(componentType, ApplicationID)
        Dim objOneProp As HyDrawSystem.PropertySpec = New HyDrawSystem.PropertySpec
        Dim oTable As DataTable = GetComponentDesignProperties(CStr(CompTypeID))
        For RowNo As Integer = 0 To oTable.Rows.Count - 1
            objOneProp = New HyDrawSystem.PropertySpec
            objOneProp.InternalName = CStr(oTable.Rows(RowNo)("InternalName"))
            objOneProp.Displayable = CBool(oTable.Rows(RowNo)("DisplayProperty"))
            objOneProp.Visible = CBool(oTable.Rows(RowNo)("IsVisible"))
            objOneProp.SortKey = CInt(oTable.Rows(RowNo)("SortKey"))
            objOneProp.Datatype = CInt(oTable.Rows(RowNo)("PropertyDataType"))

            If objOneProp.Datatype = HyDrawSystem.PropertySpec.EnumDataType.DtReal Then
                Dim unitCatID As Integer = CInt(oTable.Rows(RowNo)("UnitCategory"))
                ' The unit depends on both the row's unit category and the unitType argument, so
                ' the same property can show a different suffix for a different unit system.
                Dim strUnitName As String = mvarHyDrawGenData.GetDefaultUnit(unitCatID, unitType)
                If strUnitName.Trim = String.Empty Then
                    objOneProp.Name = CStr(oTable.Rows(RowNo)("DisplayName"))
                Else
                    objOneProp.Name = CStr(oTable.Rows(RowNo)("DisplayName") & " {" & strUnitName & "}")
                End If
            Else
                objOneProp.Name = CStr(oTable.Rows(RowNo)("DisplayName"))
            End If

            oProperties.AddProperty(objOneProp)
            objOneProp = Nothing

        Next
        Return oProperties

    End Function

    ''' <summary>
    ''' Returns the single UnitCategory of the property with this ID, as an integer, through the
    ''' scalar helper.
    ''' </summary>
    Public Function GetPropertyUnitCategoryID(ByVal PropertyID As Integer) As Integer
        Dim sSql As String = "Select UnitCategory From Properties where PropertyID =" & PropertyID
        Return GetIntegerValueUsingCommandExecuteScalar(sSql)
    End Function
    ''' <summary>
    ''' Builds "componenttype IN(...)" limited to one application ID. Unlike the property-name
    ''' lookup above, the multi-name branch does not skip Nothing or blank entries. A Nothing entry
    ''' throws when Replace or Trim is applied, and a blank one becomes an empty literal in the
    ''' list. Because the helper returns a single integer, only one ID comes back even when several
    ''' listed types match.
    ''' </summary>
    Public Function GetCompTypeIDFromCompType(ByVal CompType() As String, ByVal ApplicationID As Integer) As Integer
        Dim sSql As String = "Select ComponentTypeID"
        sSql += " from ComponentTypes"
        sSql = sSql & " where ApplicationID=" & ApplicationID
        sSql = sSql & " and componenttype IN("

        If CompType.Length = 1 Then
            If Not CompType(0).Trim = String.Empty Then
                If UseSQLLibrary Then
                    sSql += "N'" & Replace(CompType(0), "'", "''") & "')"
                Else
                    sSql += "'" & Replace(CompType(0), "'", "''") & "')"
                End If
            End If
        ElseIf CompType.Length > 1 Then
            If UseSQLLibrary Then
                sSql = sSql & "N'" & Replace(CompType(0), "'", "''") & "'"
            Else
                sSql = sSql & "'" & Replace(CompType(0), "'", "''") & "'"
            End If
            For Count As Integer = 1 To CompType.Length - 1
                If UseSQLLibrary Then
                    sSql += ",N'" & Replace(CompType(Count), "'", "''") & "'"
                Else
                    sSql += ",'" & Replace(CompType(Count), "'", "''") & "'"
                End If
            Next
            sSql += ")"
        End If
        Return GetIntegerValueUsingCommandExecuteScalar(sSql)
    End Function
    ''' <summary>
    ''' Reads the first column of every row as a display-property ID and joins them into an unquoted
    ''' list, so rows with 3 and 7 give "3,7". The values must therefore be numeric. An empty table
    ''' gives "NULL", and IN (NULL) matches no row.
    ''' </summary>
    Public Function GetDisplayPropertyInfoWithPropDetails(ByVal DisplayPropIDs As DataTable) As DataTable
        Dim bIsDesignPropExists As Boolean = False

        Dim sIDList As String = String.Empty
        If DisplayPropIDs.Rows.Count = 1 Then
            sIDList &= DisplayPropIDs.Rows(0).Item(0).ToString
        ElseIf DisplayPropIDs.Rows.Count > 1 Then
            sIDList &= DisplayPropIDs.Rows(0).Item(0).ToString
            For Count As Integer = 1 To DisplayPropIDs.Rows.Count - 1
                sIDList &= "," & DisplayPropIDs.Rows(Count).Item(0).ToString
            Next
        End If
        If sIDList = String.Empty Then sIDList = "NULL"
        Dim sTableCheckSql As String = "Select * from DisplayPropertyInfo where DisplayPropID In (" & sIDList & ") and isDesignProperty <> 0"

        ' A first query checks whether any of the requested display properties is a design
        ' property. Its answer decides which join the main query uses below.
        Dim oTable As DataTable = FillUsingAdapterAndReturnDataTable(sTableCheckSql, "isDesignProperty")
        If oTable.Rows.Count > 0 Then bIsDesignPropExists = True
        Dim sSql As String = "SELECT DisplayPropertyInfo.DisplayPropID, DisplayProperties.InternalName as DisplayPropInternalName, DisplayPropertyInfo.isDesignProperty,"
        sSql &= "DisplayPropertyInfo.Prefix, DisplayPropertyInfo.Suffix, DisplayPropertyInfo.ShowUnit, DisplayPropertyInfo.PropIndex, "
        sSql &= "Properties.PropertyID, Properties.InternalName, Properties.DisplayName, Properties.PropertyDataType, Properties.UnitCategory, "
        sSql &= "DesignProperties.InternalName AS DesignInternalName, DesignProperties.DisplayName AS DesignDispName, "
        sSql &= "DesignProperties.UnitCategory AS DesignUnitCat FROM DisplayProperties INNER JOIN "
        ' When design properties are present, Properties is LEFT joined. Entries whose PropertyID
        ' has no row in Properties are then kept, with empty Properties columns, and take their
        ' details from the DesignProperties columns instead. Without any design property, the
        ' INNER join drops such entries.
        If bIsDesignPropExists Then
            sSql &= "((DisplayPropertyInfo LEFT JOIN Properties ON DisplayPropertyInfo.PropertyID = Properties.PropertyID) "
        Else
            sSql &= "((DisplayPropertyInfo INNER JOIN Properties ON DisplayPropertyInfo.PropertyID = Properties.PropertyID) "
        End If

        ' DesignProperties is always LEFT joined, so model-property rows come back with empty
        ' Design* columns. The result is ordered by PropIndex to keep the configured display
        ' order.
        sSql &= "LEFT JOIN DesignProperties ON DisplayPropertyInfo.PropertyID = DesignProperties.PropertyID) "
        sSql &= "ON DisplayProperties.PropertyID = DisplayPropertyInfo.DisplayPropID WHERE DisplayPropID In (" & sIDList
        sSql &= ") order by PropIndex"

        Return FillUsingAdapterAndReturnDataTable(sSql, "DisplayPropertyInfo")
    End Function


    ''' <summary>
    ''' Looks up the PropertyID of a display property by its exact internal name through the scalar
    ''' helper, with the N prefix when UseSQLLibrary is set.
    ''' </summary>
    Public Function GetDisplayPropertyIDByInternalName(ByVal InternalName As String) As Integer
        Dim sSql As String
        If UseSQLLibrary Then
            sSql = "Select PropertyID From DisplayProperties Where InternalName = N'" & Replace(InternalName, "'", "''") & "'"
        Else
            sSql = "Select PropertyID From DisplayProperties Where InternalName = '" & Replace(InternalName, "'", "''") & "'"
        End If
        Return GetIntegerValueUsingCommandExecuteScalar(sSql)
    End Function
    ''' <summary>
    ''' Selects the design properties linked to the type that a subquery finds by name and
    ''' application, sorted by sortkey. The type name is written without the N prefix here, even
    ''' when UseSQLLibrary is set.
    ''' </summary>
    Public Function GetComponentDesignProperties(ByVal ComponentType As String, ByVal ApplicationID As Integer) As DataTable
        Dim sSql As String = "Select ComponentDesignProperties.PropertyID, InternalName,DisplayName,DisplayProperty,PropertyDataType,"
        sSql &= " UnitCategory,ComponentDesignProperties.SortKey,ComponentDesignProperties.IsVisible FROM DesignProperties,"
        sSql &= " ComponentDesignProperties Where ComponentDesignProperties.ComponentTypeId="
        sSql &= " (select ComponentTypeID from ComponentTypes where ComponentType ='" & Replace(ComponentType, "'", "''") & "' and ApplicationID =" & ApplicationID & ")"
        sSql &= " And ComponentDesignProperties.PropertyId=DesignProperties.PropertyId order by sortkey"
        Return FillUsingAdapterAndReturnDataTable(sSql, "DesignProperties")
    End Function
    ''' <summary>
    ''' Model-property counterpart of the design query above. It adds the master-list, mandatory and
    ''' table-link columns. Any exception gives back Nothing rather than an empty table, so a caller
    ''' that reads Rows must check for Nothing first.
    ''' </summary>
    Public Function GetComponentModelProperties(ByVal ComponentType As String, ByVal ApplicationID As Integer) As DataTable
        Dim oTable As DataTable
        Try
            Dim sSql As String = "Select ComponentProperties.PropertyID, InternalName,DisplayName,DisplayProperty,UseMasterList, PropertyDataType, "
            sSql &= "UnitCategory, ComponentProperties.SortKey,ComponentProperties.IsVisible,MandatoryItem,TableName,LinkedTableName,InternalFieldName FROM "
            sSql &= "Properties, ComponentProperties Where ComponentProperties.ComponentTypeId="
            sSql &= " (select ComponentTypeID from ComponentTypes where ComponentType ='" & Replace(ComponentType, "'", "''") & "' and ApplicationID =" & ApplicationID & ")"
            sSql &= " And ComponentProperties.PropertyId=Properties.PropertyId order by sortkey"

            oTable = FillUsingAdapterAndReturnDataTable(sSql, "ModelProperties")

        Catch ex As Exception
            oTable = Nothing
        End Try
        Return oTable

    End Function
    ''' <summary>
    ''' Display properties linked to the named type, sorted alphabetically by DisplayName rather
    ''' than by a sort key.
    ''' </summary>
    Public Function GetComponentDisplayProperties(ByVal ComponentType As String, ByVal ApplicationId As Integer) As DataTable
        Dim sSql As String = "Select ComponentDisplayProperties.PropertyID, InternalName,DisplayName,ComponentDisplayProperties.IsVisible FROM DisplayProperties, ComponentDisplayProperties "
        sSql &= " Where ComponentDisplayProperties.PropertyId=DisplayProperties.PropertyId and  ComponentDisplayProperties.ComponentTypeId="
        sSql &= " (select ComponentTypeID from ComponentTypes where ComponentType ='" & Replace(ComponentType, "'", "''") & "' and ApplicationID =" & ApplicationId & ")"
        sSql = sSql & " order by DisplayName"

        Return FillUsingAdapterAndReturnDataTable(sSql, "ComponetDisplayProperties")
    End Function
    ''' <summary>
    ''' Name-based twin of GetPropertiesInsertSymbolByID. The literal type name "Port" triggers the
    ''' ExternalPortData path, and other types load model properties by name and application. Values
    ''' follow the same rule: the model code for "ModelCode" properties, a stored custom value for
    ''' the rest, and empty when no model-code ID resolves.
    ''' </summary>
    Public Function GetPropertiesInsertSymbol(ByVal componentType As String, ByVal ApplicationId As Integer, ByVal unitType As Utilities.EnumUnitType, Optional ByVal modelcode As String = "") As HyDrawSystem.Properties
        Dim oProperties As New HyDrawSystem.Properties
        If componentType = "Port" Then
            Dim oExtPortData As New ExternalPortData(DataFolderPath, Nothing)
            oProperties = oExtPortData.GetPortPropertiesInsertSymbol(unitType)
            oExtPortData.Dispose()
            oExtPortData = Nothing
            Return oProperties
        End If
        Dim ModelCodeID As Integer
        If modelcode <> "" Then
            ModelCodeID = getModelCodeIDbyModelCodeOrBase(modelcode)
        Else
            ModelCodeID = 0
        End If

        Dim objOneProp As HyDrawSystem.PropertySpec = New HyDrawSystem.PropertySpec
        ' The table can be Nothing if the model-property query failed, and Rows is read on it
        ' directly.
        Dim oTable As DataTable = GetComponentModelProperties(componentType, ApplicationId)
        For RowNo As Integer = 0 To oTable.Rows.Count - 1
            objOneProp = New HyDrawSystem.PropertySpec
            objOneProp.InternalName = CStr(oTable.Rows(RowNo)("InternalName"))
            objOneProp.Displayable = CBool(oTable.Rows(RowNo)("DisplayProperty"))
            objOneProp.Visible = CBool(oTable.Rows(RowNo)("IsVisible"))
            objOneProp.SortKey = CInt(oTable.Rows(RowNo)("SortKey"))
            objOneProp.Datatype = CInt(oTable.Rows(RowNo)("PropertyDataType"))
            objOneProp.UnitCategory = CInt(oTable.Rows(RowNo)("UnitCategory"))
            objOneProp.Name = CStr(oTable.Rows(RowNo)("DisplayName"))
            'we do this for only custom data components. If we have a catalog component set the value only from the 
            'database
            If Not ModelCodeID = 0 Then
                If objOneProp.InternalName.Contains("ModelCode") Then
                    objOneProp.Value = modelcode
                Else
                    Dim sCustPropValue As String = GetCustPropDataByModelCodeID(CStr(ModelCodeID), objOneProp.InternalName)
                    objOneProp.Value = sCustPropValue
                End If
            Else
                objOneProp.Value = String.Empty
            End If
            oProperties.AddProperty(objOneProp)
            objOneProp = Nothing

        Next
        Return oProperties
    End Function
    ''' <summary>
    ''' Builds specs from design properties by type name. Unlike GetComponentDesignProperties, no
    ''' unit suffix is added, and UnitCategory is stored on each spec.
    ''' </summary>
    Public Function GetComponentDesignPropertiesInsertSymbol(ByVal componentType As String, ByVal ApplicationID As Integer, ByVal unitType As Utilities.EnumUnitType) As HyDrawSystem.Properties
        Dim oProperties As New HyDrawSystem.Properties
        Dim objOneProp As HyDrawSystem.PropertySpec = New HyDrawSystem.PropertySpec
        Dim oTable As DataTable = GetComponentDesignProperties(componentType, ApplicationID)
        For RowNo As Integer = 0 To oTable.Rows.Count - 1
            objOneProp = New HyDrawSystem.PropertySpec
            objOneProp.InternalName = CStr(oTable.Rows(RowNo)("InternalName"))
            objOneProp.Displayable = CBool(oTable.Rows(RowNo)("DisplayProperty"))
            objOneProp.Visible = CBool(oTable.Rows(RowNo)("IsVisible"))
            objOneProp.SortKey = CInt(oTable.Rows(RowNo)("SortKey"))
            objOneProp.Datatype = CInt(oTable.Rows(RowNo)("PropertyDataType"))
            objOneProp.UnitCategory = CInt(oTable.Rows(RowNo)("UnitCategory"))
            objOneProp.Name = CStr(oTable.Rows(RowNo)("DisplayName"))
            oProperties.AddProperty(objOneProp)
            objOneProp = Nothing

        Next
        Return oProperties
    End Function
    ''' <summary>
    ''' Returns every column of the single Properties row with this ID, or an empty table when the
    ''' ID is not found.
    ''' </summary>
    Public Function GetPropertyDetailsByID(ByVal PropertyID As Integer) As DataTable
        Dim sSql As String = "Select * From Properties where PropertyID =" & PropertyID

        Return FillUsingAdapterAndReturnDataTable(sSql, "Properties")
    End Function
    ''' <summary>
    ''' Matches the exact internal name, with doubled quotes and no N prefix.
    ''' </summary>
    Public Function GetDesignProperties(ByVal InternalName As String) As DataTable
        Dim sSql As String = "Select * From DesignProperties Where InternalName = '" & Replace(InternalName, "'", "''") & "'"
        Return FillUsingAdapterAndReturnDataTable(sSql, "DesignProperties")
    End Function
    ''' <summary>
    ''' Works like GetPropertiesInsertSymbol but resolves the model-code ID from a part number.
    ''' Properties whose internal name contains "PartNumber" receive the part number itself. An
    ''' empty part number, or one that resolves to 0, leaves all values empty.
    ''' </summary>
    Public Function GetPropertiesInsertSymbolByPartNumber(ByVal componentType As String, ByVal ApplicationId As Integer, ByVal unitType As Utilities.EnumUnitType, ByVal PartNumber As String) As HyDrawSystem.Properties
        Dim oProperties As New HyDrawSystem.Properties
        If componentType = "Port" Then
            Dim oExtPortData As New ExternalPortData(DataFolderPath, Nothing)
            oProperties = oExtPortData.GetPortPropertiesInsertSymbol(unitType)
            oExtPortData.Dispose()
            oExtPortData = Nothing
            Return oProperties
        End If
        Dim ModelCodeID As Integer
        If PartNumber <> "" Then
            ModelCodeID = getModelCodeIDbyPartNumber(PartNumber)
        Else
            ModelCodeID = 0
        End If

        Dim objOneProp As HyDrawSystem.PropertySpec = New HyDrawSystem.PropertySpec
        Dim oTable As DataTable = GetComponentModelProperties(componentType, ApplicationId)
        For RowNo As Integer = 0 To oTable.Rows.Count - 1
            objOneProp = New HyDrawSystem.PropertySpec
            objOneProp.InternalName = CStr(oTable.Rows(RowNo)("InternalName"))
            objOneProp.Displayable = CBool(oTable.Rows(RowNo)("DisplayProperty"))
            objOneProp.Visible = CBool(oTable.Rows(RowNo)("IsVisible"))
            objOneProp.SortKey = CInt(oTable.Rows(RowNo)("SortKey"))
            objOneProp.Datatype = CInt(oTable.Rows(RowNo)("PropertyDataType"))
            objOneProp.UnitCategory = CInt(oTable.Rows(RowNo)("UnitCategory"))
            objOneProp.Name = CStr(oTable.Rows(RowNo)("DisplayName"))
            'we do this for only custom data components. If we have a catalog component set the value only from the 
            'database
            If Not ModelCodeID = 0 Then
                If objOneProp.InternalName.Contains("PartNumber") Then
                    objOneProp.Value = PartNumber
                Else
                    Dim sCustPropValue As String = GetCustPropDataByModelCodeID(CStr(ModelCodeID), objOneProp.InternalName)
                    objOneProp.Value = sCustPropValue
                End If
            Else
                objOneProp.Value = String.Empty
            End If
            oProperties.AddProperty(objOneProp)
            objOneProp = Nothing

        Next
        Return oProperties
    End Function

    ''' <summary>
    ''' Returns the display name and internal name of every Properties row, unfiltered and unsorted.
    ''' </summary>
    Public Function GetPropertiesDisplayNameAndInternalName() As DataTable
        Dim sSql As String = "Select DisplayName , InternalName From Properties"

        Return FillUsingAdapterAndReturnDataTable(sSql, "Properties")
    End Function

    ''' <summary>
    ''' The two branches return differently shaped tables. With UseSQLLibrary, a join against
    ''' PropertyDataType adds the PropertyType column. Otherwise the raw PropertyDataType column is
    ''' read and the table is passed to AddPropertyTypeToDataTable before being returned.
    ''' </summary>
    Public Function GetPropertyTypeAndInternalName() As DataTable
        Dim sSql As String
        If (UseSQLLibrary) Then
            sSql = "select PropertyDataType.PropertyType , Properties.DisplayName , properties.InternalName from PropertyDataType , properties where Properties.PropertyDataType = PropertyDataType.PropertyTypeID "
            Return FillUsingAdapterAndReturnDataTable(sSql, "Properties")
        Else
            sSql = "SELECT PropertyDataType, DisplayName, InternalName FROM Properties"
            Dim oTable As DataTable = FillUsingAdapterAndReturnDataTable(sSql, "Properties")
            AddPropertyTypeToDataTable(oTable)
            Return oTable
        End If
    End Function
    ''' <summary>
    ''' Returns UnitCategory, DisplayName and InternalName for every property, with no filter or
    ''' sort.
    ''' </summary>
    Public Function GetPropertyUnitTypeAndDisplayName() As DataTable
        Dim sSql As String = "select Properties.UnitCategory , Properties.DisplayName , properties.InternalName from properties "
        Return FillUsingAdapterAndReturnDataTable(sSql, "Properties")
    End Function
    ' EmptyCavity Data Functions
    Public Function GetEmptyCavityFolderName(ByRef ApplicationID As Short) As String
        ' ApplicationID is passed ByRef but only read. The path comes from the EmptyCavity row for
        ' this application, and any exception during the lookup gives back an empty string.
        Dim sSymbolPath As String
        Try
            Dim sSql As String = "Select SymbolPath from InterfaceEmptyCavityType where InternalName = 'EmptyCavity' AND ApplicationID = " & ApplicationID.ToString
            sSymbolPath = GetStringValueUsingCommandExecuteScalar(sSql)
        Catch ex As Exception
            sSymbolPath = String.Empty
        End Try
        Return sSymbolPath
    End Function
    Public Function GetEmptyCavityProperties(ByRef ApplicationID As Short) As DataTable
        Dim oTable As DataTable
        Try
            ' The inner derived table T1 pairs property IDs with sort keys from
            ' InterfaceEmptyCavityProperties for the application's EmptyCavity type, and is joined
            ' to Properties on those IDs. The query has no ORDER BY, so row order is whatever the
            ' database returns.
            Dim sSql As String = "Select PropertyID, InternalName,DisplayName,DisplayProperty,UnitCategory,PropertyDataType, SortKey " _
             & "from (Select PropertyID,InternalName,DisplayName,DisplayProperty,UnitCategory,PropertyDataType, SortKey from Properties, " _
             & "(Select PropID, SortKey from InterfaceEmptyCavityProperties " _
             & "where TypeID = (Select TypeID from InterfaceEmptyCavityType where InternalName = 'EmptyCavity' AND ApplicationID = " & ApplicationID.ToString & ")) as T1 " _
             & "where Properties.PropertyID = T1.PropID )"

            oTable = FillUsingAdapterAndReturnDataTable(sSql, "tempTable")
        Catch ex As Exception
            ' On failure, a new DataTable with no columns is returned, so a caller that reads
            ' named columns must check that the table has rows first.
            oTable = New DataTable
        End Try
        Return oTable
    End Function

End Class
