Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports HyDrawSystem.DBConnectionManager
Imports HyDrawSystem.Utilities
Imports HyDrawSystem
Imports HyDrawSystem.ComponentLibraryData
Imports HyDrawLibraryManager_Utility
Imports System.IO

Partial Public Class ComponentData
    Implements IDisposable
    ''' <summary>
    ''' Returns components of one type, narrowed by an optional part-number prefix, manufacturer
    ''' list and linked symbol; rows are enriched only when at least one matches. The libraryID and
    ''' UnitType parameters are not read here.
    ''' </summary>
    Public Function GetLinkedCompDataByPartNumber(compTypeId As Integer, manufacturers() As String, PartNumber As String, symbolName As String, libraryID As Integer, UnitType As EnumUnitType) As DataTable
        Dim SqlStr As String = "Select Components.ModelCodeID, ModelCode , Description, Manufacturer, BaseModel FROM Components,Manufacturer"
        ' ComponentPartNumber is added to the FROM list only when a part number is given, so
        ' queries without one return one row per component instead of one per part number.
        If PartNumber.Trim <> String.Empty Then
            SqlStr = SqlStr + ",ComponentPartNumber"
        End If
        SqlStr = SqlStr + " WHERE ComponentTypeID= " & compTypeId & "and Components.ManufacturerID=Manufacturer.ManufacturerID"
        If PartNumber.Trim <> String.Empty Then
            SqlStr = SqlStr + " and Components.ModelCodeID=ComponentPartNumber.ModelCodeID"
            If UseSQLLibrary Then
                ' Prefix match: the trimmed input with quotes doubled plus a trailing %, so "AB"
                ' finds "AB12" and "ABX" but not "XAB".
                SqlStr = SqlStr + " and ComponentPartNumber.PartNumber LIKE N'" + PartNumber.Trim.Replace("'", "''") + "%'"
            Else
                SqlStr = SqlStr + " and ComponentPartNumber.PartNumber LIKE'" + PartNumber.Trim.Replace("'", "''") + "%'"
            End If
        End If

        ' An empty array or a single blank name adds no manufacturer filter; with two or more
        ' names every entry goes into the IN list, blanks included.
        If manufacturers.Length = 1 Then
            If manufacturers(0).Trim <> String.Empty Then
                If UseSQLLibrary Then
                    SqlStr = SqlStr + " and manufacturer.Manufacturer=N'" & manufacturers(0).Replace("'", "''") & "'"
                Else
                    SqlStr = SqlStr + " and manufacturer.Manufacturer='" & manufacturers(0).Replace("'", "''") & "'"
                End If
            End If
        ElseIf manufacturers.Length > 1 Then
            If UseSQLLibrary Then
                SqlStr = SqlStr + " and manufacturer.Manufacturer IN (N'" & manufacturers(0).Replace("'", "''") & "'"
            Else
                SqlStr = SqlStr + " and manufacturer.Manufacturer IN ('" & manufacturers(0).Replace("'", "''") & "'"
            End If
            ' The first name was written with the opening parenthesis above, so this loop starts
            ' at index 1 and prefixes each further name with a comma, e.g. {"A","B","C"} gives IN
            ' ('A','B','C').
            For i As Integer = 1 To manufacturers.Length - 1
                If UseSQLLibrary Then
                    SqlStr = SqlStr + ",N'" & manufacturers(i).Replace("'", "''") & "'"
                Else
                    SqlStr = SqlStr + ",'" & manufacturers(i).Replace("'", "''") & "'"
                End If
            Next
            SqlStr = SqlStr + ")"
        End If
        Dim LinkedModelCodeID As Collection
        ' With a symbol name, results are limited to the model codes GetLinkedModelCodeID links to
        ' it; the Collection is 1-based, hence the loop from 1 to Count.
        If symbolName.Trim <> String.Empty Then
            LinkedModelCodeID = GetLinkedModelCodeID(symbolName)
            SqlStr = SqlStr & " and Components.ModelCodeID IN ("
            If Not LinkedModelCodeID Is Nothing Then
                If LinkedModelCodeID.Count <> 0 Then
                    For i As Integer = 1 To LinkedModelCodeID.Count
                        If Not i = 1 Then SqlStr = SqlStr & ","
                        SqlStr = SqlStr & LinkedModelCodeID.Item(i)
                    Next
                End If
            End If
            ' When nothing is linked the list becomes IN (NULL), which no row satisfies, so a
            ' symbol without links yields an empty table instead of an unfiltered one.
            If LinkedModelCodeID Is Nothing OrElse LinkedModelCodeID.Count = 0 Then SqlStr = SqlStr & "NULL"
            SqlStr = SqlStr & ")"
        End If
        Dim dataTable As DataTable = FillUsingAdapterAndReturnDataTable(SqlStr, "ComponentData")
        ' PopulateOptionalProperties runs before PopulateDataSheet and neither is called for an
        ' empty result.
        If (dataTable.Rows.Count > 0) Then
            PopulateOptionalProperties(dataTable, compTypeId, False)
            PopulateDataSheet(dataTable)
        End If
        Return dataTable
    End Function
    ''' <summary>
    ''' Lists candidate accessories or components, matched either by model-code prefix (ByModelCode)
    ''' or by part-number prefix. The type filter is either one given ComponentTypeId or, when that
    ''' is 0, the set of types for the application.
    ''' </summary>
    Public Function GetAccessories(ComponentTypeId As Integer, manufacturers() As String, modelCode As String, SearchCriteria() As String, ApplicationID As Integer, UnitType As EnumUnitType, SearchCondition() As String, AsComponent As Boolean, ByModelCode As Boolean) As DataTable
        Dim CompTypeId As String = String.Empty
        Dim sqlstring = ""
        ' In this branch the model-code condition is kept in CompTypeId rather than sqlstring, so
        ' it is appended after the manufacturer filter together with the type filter.
        If ByModelCode Then
            sqlstring = "SELECT ModelCodeID, ModelCode,BaseModel, Manufacturer, Description,ComponentTypeId"
            sqlstring = sqlstring & " FROM Components, manufacturer"
            sqlstring = sqlstring & " WHERE Manufacturer.ManufacturerID = Components.ManufacturerID "
            If (modelCode <> String.Empty) Then
                If UseSQLLibrary Then
                    CompTypeId = CompTypeId & " and ModelCode Like N'" & Replace(modelCode, "'", "''") & "%'"
                Else
                    CompTypeId = CompTypeId & " and ModelCode Like '" & Replace(modelCode, "'", "''") & "%'"
                End If
            End If
        Else
            ' Joining ComponentPartNumber gives one row per part number, so a component with three
            ' part numbers appears three times.
            sqlstring = "SELECT Components.ModelCodeID,ComponentPartNumber.PartNumber, ModelCode,BaseModel, Manufacturer, Description,ComponentTypeId"
            sqlstring = sqlstring & " FROM Components, manufacturer,ComponentPartNumber "
            sqlstring = sqlstring & " WHERE Manufacturer.ManufacturerID = Components.ManufacturerID and Components.ModelCodeID = ComponentPartNumber.ModelCodeID"
            If (modelCode.Trim <> String.Empty) Then
                If UseSQLLibrary Then
                    sqlstring = sqlstring & " and ComponentPartNumber.PartNumber LIKE N'" & modelCode.Trim.Replace("'", "''") & "%'"
                Else
                    sqlstring = sqlstring & " and ComponentPartNumber.PartNumber LIKE'" & modelCode.Trim.Replace("'", "''") & "%'"
                End If
            End If
        End If
        If manufacturers.Length = 1 Then
            If manufacturers(0).Trim <> String.Empty Then
                If UseSQLLibrary Then
                    sqlstring = sqlstring + " and manufacturer.Manufacturer=N'" + manufacturers(0).Replace("'", "''") + "'"
                Else
                    sqlstring = sqlstring + " and manufacturer.Manufacturer='" + manufacturers(0).Replace("'", "''") + "'"
                End If
            End If
        ElseIf manufacturers.Length > 1 Then
            If UseSQLLibrary Then
                sqlstring = sqlstring + " and manufacturer.Manufacturer IN (N'" + manufacturers(0).Replace("'", "''") + "'"
            Else
                sqlstring = sqlstring + " and manufacturer.Manufacturer IN ('" + manufacturers(0).Replace("'", "''") + "'"
            End If
            For i As Integer = 1 To manufacturers.Length - 1
                If UseSQLLibrary Then
                    sqlstring = sqlstring + ",N'" + manufacturers(i).Replace("'", "''") + "'"
                Else
                    sqlstring = sqlstring + ",'" + manufacturers(i).Replace("'", "''") + "'"
                End If
            Next
            sqlstring = sqlstring + ")"
        End If
        ' A nonzero ComponentTypeId restricts to that type alone; 0 means "all types for
        ' ApplicationID", taken from the first column of the related-types table.
        If ComponentTypeId <> 0 Then
            CompTypeId = CompTypeId & " and ComponentTypeId = " & ComponentTypeId
        Else
            CompTypeId = CompTypeId & " and ComponentTypeId IN (" & ComponentTypeId
            Dim CompTypesRel As New DataTable
            ' AsComponent selects which type list is used: types with a symbol from
            ' GetComponentTypesWithSymbol, or the accessory types from GetComponentTypeAcce.
            If AsComponent = True Then
                CompTypesRel = GetComponentTypesWithSymbol(ApplicationID, False)
            Else
                CompTypesRel = GetComponentTypeAcce(ApplicationID)
            End If
            For i As Integer = 0 To CompTypesRel.Rows.Count - 1
                If i = 0 Then
                    CompTypeId = CompTypeId & CompTypesRel.Rows(i)(0)
                Else
                    CompTypeId = CompTypeId & "," & CompTypesRel.Rows(i)(0)
                End If
            Next
            CompTypeId = CompTypeId & ")"
        End If
        If Not CompTypeId = String.Empty Then
            sqlstring = sqlstring & CompTypeId
        End If
        ' Nothing from the fill helper is passed through as Nothing, so callers must check for it
        ' before reading rows.
        Dim dataTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlstring, "ComponentData")
        If dataTable Is Nothing Then
            Return Nothing
        Else
            ' Search properties are only added when a specific type was requested and criteria
            ' were supplied; queries across all types come back without them.
            If ComponentTypeId <> 0 Then
                If Not SearchCriteria Is Nothing Then
                    AddSearchProperties(dataTable, SearchCriteria, UnitType, SearchCondition, False, "")
                End If
            End If
            Return dataTable
        End If
    End Function
    ''' <summary>
    ''' Same type and model-code logic as the ByModelCode branch of GetAccessories, but it takes a
    ''' single manufacturer string and always uses the with-symbol type list when ComponentTypeId is
    ''' 0.
    ''' </summary>
    Public Function GetComponentListAsAccessory(ComponentTypeId As Integer, manufacturers As String, modelCode As String, SearchCriteria() As String, ApplicationID As Integer, UnitType As EnumUnitType, SearchCondition() As String) As DataTable
        Dim CompTypeId As String = String.Empty
        Dim sqlstring = "SELECT ModelCodeID, ModelCode,BaseModel, Manufacturer, Description,ComponentTypeId"
        sqlstring = sqlstring & " FROM Components, manufacturer"
        sqlstring = sqlstring & " WHERE Manufacturer.ManufacturerID = Components.ManufacturerID "
        If manufacturers.Trim <> String.Empty Then
            If UseSQLLibrary Then
                sqlstring = sqlstring + " and manufacturer.Manufacturer=N'" + manufacturers.Replace("'", "''") + "'"
            Else
                sqlstring = sqlstring + " and manufacturer.Manufacturer='" + manufacturers.Replace("'", "''") + "'"
            End If
        End If
        If ComponentTypeId <> 0 Then
            CompTypeId = CompTypeId & " and ComponentTypeId = " & ComponentTypeId
        Else
            CompTypeId = CompTypeId & " and ComponentTypeId IN (" & ComponentTypeId
            Dim CompTypesRel As DataTable
            CompTypesRel = GetComponentTypesWithSymbol(ApplicationID, False)
            For i As Integer = 0 To CompTypesRel.Rows.Count - 1
                If i = 0 Then
                    CompTypeId = CompTypeId & CompTypesRel.Rows(i)(0)
                Else
                    CompTypeId = CompTypeId & "," & CompTypesRel.Rows(i)(0)
                End If
            Next
            CompTypeId = CompTypeId & ")"
        End If
        ' Unlike the part-number filters, the model code is not trimmed before the prefix match,
        ' so leading or trailing spaces are part of the pattern.
        If Not modelCode = String.Empty Then
            If UseSQLLibrary Then
                CompTypeId = CompTypeId & " and ModelCode Like N'" & Replace(modelCode, "'", "''") & "%'"
            Else
                CompTypeId = CompTypeId & " and ModelCode Like '" & Replace(modelCode, "'", "''") & "%'"
            End If
        End If
        If Not CompTypeId = String.Empty Then
            sqlstring = sqlstring & CompTypeId
        End If
        ' Sorting is applied last because ORDER BY must follow every appended WHERE condition.
        sqlstring = sqlstring & " order by Manufacturer"
        Dim dataTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlstring, "ComponentData")

        If dataTable Is Nothing Then
            Return Nothing
        Else
            If ComponentTypeId <> 0 Then
                If Not SearchCriteria Is Nothing Then
                    AddSearchProperties(dataTable, SearchCriteria, UnitType, SearchCondition, False, "")
                End If
            End If
            Return dataTable
        End If
    End Function
    ''' <summary>
    ''' Returns only those accessories of ModelCodeID whose component type occurs more than once
    ''' among that model's accessories. For example, accessory types {5, 5, 7} return the two type-5
    ''' rows and drop the type-7 row.
    ''' </summary>
    Public Function GetLinkedAccessoryofSameComponentType(ModelCodeID As Integer) As DataTable
        ''to join Components accessory table to fill accessory table 
        Dim SqlStr As String = "Select ModelCode, ComponentTypeID , ComponentAccessories.Qty From Components, ComponentAccessories Where Components.ModelCodeID = ComponentAccessories.AccessoryModelCodeID And  ComponentAccessories.ModelCodeID =" & ModelCodeID & " "
        SqlStr = SqlStr & "And ComponentTypeID In (Select  Components.ComponentTypeID from Components, ComponentAccessories Where   Components.ModelCodeID = ComponentAccessories.AccessoryModelCodeID And  ComponentAccessories.ModelCodeID = " & ModelCodeID & " "
        ' HAVING Count > 1 in the subquery selects the repeated component types. The outer query
        ' then keeps the accessory rows of those types.
        SqlStr = SqlStr & "GROUP BY Components.ComponentTypeID Having Count(Components.ComponentTypeID) >1)"
        Return FillUsingAdapterAndReturnDataTable(SqlStr, "LinkedAccessory")
    End Function
    ''' <summary>
    ''' Returns every accessory of ModelCodeID with its type and quantity; GROUP BY collapses rows
    ''' identical in all three columns into one.
    ''' </summary>
    Public Function GetLinkedAccessory(ModelCodeID As Integer) As DataTable
        ''to join Components accessory table to fill accessory table 
        Dim SqlStr As String = "Select ModelCode, ComponentTypeID , ComponentAccessories.Qty From Components, ComponentAccessories Where Components.ModelCodeID = ComponentAccessories.AccessoryModelCodeID And  ComponentAccessories.ModelCodeID =" & ModelCodeID & " "
        SqlStr = SqlStr & "GROUP BY ModelCode, ComponentTypeID, ComponentAccessories.Qty"
        Return FillUsingAdapterAndReturnDataTable(SqlStr, "LinkedAccessory")
    End Function
    ''' <summary>
    ''' Computes the properties common to every component type listed in CompIDTable by intersecting
    ''' their property lists. For example, types with properties {1,2,3} and {2,3,4} give {2,3}. An
    ''' empty input table returns an empty, column-less DataTable.
    ''' </summary>
    Public Function GetAccesCommonProperties(ByVal CompIDTable As DataTable) As DataTable
        Dim sqlstring As String
        Dim dataTable As New DataTable
        For i As Integer = 0 To CompIDTable.Rows.Count - 1
            sqlstring = "Select Properties.PropertyID , Properties.DisplayName ,Properties.InternalName From Properties INNER JOIN ComponentProperties ON Properties.PropertyID=ComponentProperties.PropertyID where ComponentProperties.ComponentTypeID = " & CompIDTable.Rows(i)("ComponentTypeID") & ""
            Dim dtTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlstring, "ModelProperties")
            ' The first type's property table becomes the running result, and each later type only
            ' removes rows from it.
            If i = 0 Then
                dataTable = dtTable
            Else
                Try
                    ' The loop runs backwards so that RemoveAt(j) shifts only rows already visited
                    ' and no row is skipped.
                    For j As Integer = dataTable.Rows.Count - 1 To 0 Step -1
                        Dim sqlfilter As String = "PropertyID =" & dataTable.Rows(j)(0)
                        Dim foundrow() As DataRow = dtTable.Select(sqlfilter)
                        If foundrow.Length = 0 Then
                            dataTable.Rows.RemoveAt(j)
                        End If
                    Next
                Catch ex As Exception

                End Try

            End If
        Next
        Return dataTable

    End Function
    ''' <summary>
    ''' Lists component types for one application, filtered on HasSymbol and ordered by name for
    ''' display.
    ''' </summary>
    Public Function GetAllComponentType(ByVal ApplicationId As Integer, ByVal HasSymbol As Boolean) As DataTable

        Dim sqlstring As String
        sqlstring = "Select ComponentTypeID,ComponentType From ComponentTypes Where ApplicationID = " & ApplicationId & " And HasSymbol = " & GetBooleanValue(HasSymbol)
        sqlstring = sqlstring & " order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sqlstring, "ComponentType")
    End Function
    ''' <summary>
    ''' ApplicationId picks the discipline flag: 1 filters on IsHydraulic, 2 on IsPneumatic and any
    ''' other value on IsElectrical. Accessory and subsystem flags must match exactly.
    ''' </summary>
    Public Function GetComponentTypeGroup(ApplicationId As Integer, IsAccessory As Boolean, IsSubSystem As Boolean) As DataTable
        Dim sqlstring As String
        If ApplicationId = 1 Then
            sqlstring = "Select ID,GroupDisplayName From ComponentTypeGroup Where IsHydraulic =" & GetBooleanValue(True) & " AND IsAccessory = " & GetBooleanValue(IsAccessory) & " AND IsSubSystems=" & GetBooleanValue(IsSubSystem)
            sqlstring = sqlstring & " order by GroupDisplayName"
        ElseIf ApplicationId = 2 Then
            sqlstring = "Select ID,GroupDisplayName From ComponentTypeGroup Where IsPneumatic =" & GetBooleanValue(True) & " AND IsAccessory = " & GetBooleanValue(IsAccessory) & " AND IsSubSystems=" & GetBooleanValue(IsSubSystem)
            sqlstring = sqlstring & " order by GroupDisplayName"
        Else
            sqlstring = "Select ID,GroupDisplayName From ComponentTypeGroup Where IsElectrical =" & GetBooleanValue(True) & " AND IsAccessory = " & GetBooleanValue(IsAccessory) & " AND IsSubSystems=" & GetBooleanValue(IsSubSystem)
            sqlstring = sqlstring & " order by GroupDisplayName"
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlstring, "GroupDisplayName")
    End Function
    ''' <summary>
    ''' Reads the group definitions from the Migration XML file rather than the database and returns
    ''' them sorted by display name with only the five listed columns. ds.Tables(1) is the second
    ''' table the XML produces.
    ''' </summary>
    Public Function GetComponentTypeGroup() As DataTable
        'To read xml file with dataset
        Dim ds As New DataSet()

        Dim utility As New CUtility
        ds.ReadXml(utility.GlobalSettingsPath & "\Migration\ComponentTypeGroup.xml")
        utility = Nothing

        Dim dv As New DataView(ds.Tables(1))
        dv.Sort = "GroupDisplayName ASC"

        Dim ComponentTypeGroup As DataTable

        ComponentTypeGroup = dv.ToTable(False, "GroupDisplayName", "IsAccessory", "IsHydraulic", "IsPneumatic", "IsElectrical")
        Return ComponentTypeGroup
    End Function
    ''' <summary>
    ''' Returns the display name of the group that the named component type belongs to, via the
    ''' ComponentTypeGroupID join. Types without a group ID have no matching row.
    ''' </summary>
    Public Function GetComponentTypeGroupName(ComponentType As String) As String
        Dim sqlstring As String
        sqlstring = "SELECT GroupDisplayName from ComponentTypeGroup  INNER JOIN ComponentTypes ON ComponentTypeGroup.ID=ComponentTypes.ComponentTypeGroupID where ComponentTypes.ComponentType ='" & Replace(ComponentType, "'", "''") & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlstring)
    End Function
    ''' <summary>
    ''' The IsAccessory argument is compared with the HasSymbol column, and ApplicationID narrows
    ''' the lookup to one application's type of that name.
    ''' </summary>
    Public Function GetComponentTypeGroupName(ComponentType As String, ApplicationID As Integer, IsAccessory As Boolean) As String
        Dim sqlstring As String
        sqlstring = "SELECT GroupDisplayName from ComponentTypeGroup  INNER JOIN ComponentTypes ON ComponentTypeGroup.ID=ComponentTypes.ComponentTypeGroupID where ComponentTypes.ComponentType ='" & Replace(ComponentType, "'", "''") & "' And ComponentTypes.HasSymbol = " & GetBooleanValue(IsAccessory) & " And ComponentTypes.ApplicationID = " & ApplicationID & ""
        Return GetStringValueUsingCommandExecuteScalar(sqlstring)
    End Function
    ''' <summary>
    ''' Same join as GetComponentTypeGroupName, but it returns the internal group name instead of
    ''' the display name.
    ''' </summary>
    Public Function GetComponentTypeGroupInternalName(ComponentType As String) As String
        Dim sqlstring As String
        sqlstring = "SELECT GroupInternalName from ComponentTypeGroup  INNER JOIN ComponentTypes ON ComponentTypeGroup.ID=ComponentTypes.ComponentTypeGroupID where ComponentTypes.ComponentType ='" & Replace(ComponentType, "'", "''") & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlstring)
    End Function
    ''' <summary>
    ''' Despite the parameter name, the input is matched against GroupDisplayName and the internal
    ''' name is returned.
    ''' </summary>
    Public Function GetComponentTypeGroupFromCompGroupInternalName(ComponentGroup As String) As String
        Dim sqlstring As String
        sqlstring = "SELECT GroupInternalName from ComponentTypeGroup  Where GroupDisplayName ='" & Replace(ComponentGroup, "'", "''") & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlstring)
    End Function
    ''' <summary>
    ''' Looks up a group's internal name by its numeric ID.
    ''' </summary>
    Public Function GetCompTypeGroupNameByID(ID As Integer) As String
        Dim sqlstring As String
        sqlstring = "SELECT GroupInternalName from ComponentTypeGroup  Where ID =" & ID & ""
        Return GetStringValueUsingCommandExecuteScalar(sqlstring)
    End Function
    ''' <summary>
    ''' Creates ComponentTypeGroup when the schema query finds no such table and then always seeds
    ''' it, so calling this on an existing database only adds missing groups. Exceptions are not
    ''' caught here and reach the caller.
    ''' </summary>
    Public Function UpdateDatabaseForComponentTypeGroup() As Boolean
        Dim SqlStr As String
        Dim MyDB As Microsoft.Office.Interop.Access.Dao.Database
        Dim isHydraulicField As Microsoft.Office.Interop.Access.Dao.Field
        Dim isPneumaticField As Microsoft.Office.Interop.Access.Dao.Field
        Dim isElectricalField As Microsoft.Office.Interop.Access.Dao.Field
        Dim IsAccessoryField As Microsoft.Office.Interop.Access.Dao.Field
        Dim oProp As Microsoft.Office.Interop.Access.Dao.Property
        Dim DBEngine As Microsoft.Office.Interop.Access.Dao.DBEngine
        DBEngine = New Microsoft.Office.Interop.Access.Dao.DBEngine
        Dim oCmd As New OleDbCommand
        Dim res() As String = {Nothing, Nothing, "ComponentTypeGroup", Nothing}
        ' The restriction array filters GetSchema("Tables") by table name (third position), so
        ' zero rows means the table does not exist yet.
        Dim dataTable As DataTable = oConn.GetSchema("Tables", res)
        If dataTable.Rows.Count = 0 Then
            ' Column types go through GetDataType before being placed in the DDL.
            ' GroupInternalName is UNIQUE, and that uniqueness is what the seeding step relies on
            ' when it checks for existing rows.
            SqlStr = "CREATE TABLE ComponentTypeGroup (ID " + GetDataType("COUNTER") + " CONSTRAINT PrimaryKey PRIMARY KEY, GroupInternalName " + GetDataType("TEXT(100)") + " UNIQUE , GroupDisplayName " + GetDataType("TEXT(100)") + ",IsHydraulic " + GetDataType("YESNO") + ",IsPneumatic " + GetDataType("YESNO") + ", IsElectrical " + GetDataType("YESNO") + ", IsAccessory " + GetDataType("YESNO") + ")"
            oCmd = New OleDb.OleDbCommand(SqlStr, oConn)
            oCmd.ExecuteNonQuery()
            ' The freshly created table is reopened through DAO on datapath because field
            ' properties such as DisplayControl are set through the DAO TableDefs objects, not
            ' through the OleDb command.
            MyDB = DBEngine.Workspaces(0).OpenDatabase(datapath)
            'Add Display Control property
            isHydraulicField = MyDB.TableDefs("ComponentTypeGroup").Fields("IsHydraulic")
            oProp = isHydraulicField.CreateProperty("DisplayControl", Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger, 106)
            isHydraulicField.Properties.Append(oProp)
            isPneumaticField = MyDB.TableDefs("ComponentTypeGroup").Fields("IsPneumatic")
            oProp = isPneumaticField.CreateProperty("DisplayControl", Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger, 106)
            isPneumaticField.Properties.Append(oProp)
            isElectricalField = MyDB.TableDefs("ComponentTypeGroup").Fields("IsElectrical")
            oProp = isElectricalField.CreateProperty("DisplayControl", Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger, 106)
            isElectricalField.Properties.Append(oProp)
            IsAccessoryField = MyDB.TableDefs("ComponentTypeGroup").Fields("IsAccessory")
            oProp = IsAccessoryField.CreateProperty("DisplayControl", Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger, 106)
            IsAccessoryField.Properties.Append(oProp)
            MyDB.Close()
        End If
        ' Seeding runs whether or not the table was just created.
        InsertValuesInComponentTypeGroupTable()

        oCmd.Dispose()
        oCmd = Nothing
        dataTable.Dispose()
        dataTable = Nothing
        MyDB = Nothing
        IsAccessoryField = Nothing
        isElectricalField = Nothing
        isHydraulicField = Nothing
        isPneumaticField = Nothing
        DBEngine = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Copies group definitions from ComponentTypeGroup.xml into the table, inserting only internal
    ''' names not already present. Rerunning it adds no duplicates, and existing rows are not
    ''' updated from the file.
    ''' </summary>
    Public Function InsertValuesInComponentTypeGroupTable() As Boolean
        'To read xml file with dataset
        Dim ds As New DataSet()
        Dim SqlStr As String
        Dim RecordCount As Integer
        Dim cmd As New OleDbCommand

        Dim utility As New CUtility
        ds.ReadXml(utility.GlobalSettingsPath & "\Migration\ComponentTypeGroup.xml")
        utility = Nothing

        Dim dv As New DataView(ds.Tables(1))
        dv.Sort = "GroupInternalName ASC"
        Dim ComponentTypeGroup As DataTable

        ComponentTypeGroup = dv.ToTable(False, "GroupInternalName", "GroupDisplayName", "IsHydraulic", "IsPneumatic", "IsElectrical", "IsAccessory")

        For i As Integer = 0 To ComponentTypeGroup.Rows.Count - 1
            ' An existing row is found by GroupInternalName alone, so a changed display name or
            ' changed flags in the XML do not reach rows already stored.
            SqlStr = "Select Count (*) From ComponentTypeGroup where GroupInternalName = '" & ComponentTypeGroup.Rows(i)(0).ToString.Replace("'", "''") & "' "
            cmd = New OleDb.OleDbCommand(SqlStr, oConn)
            RecordCount = CInt(cmd.ExecuteScalar())
            If RecordCount = 0 Then
                ' The two names are quoted with single quotes doubled, while the four flag columns
                ' are written into the SQL as their raw text from the XML.
                SqlStr = "Insert into ComponentTypeGroup(GroupInternalName,GroupDisplayName,IsHydraulic,IsPneumatic,IsElectrical,IsAccessory) Values('" & ComponentTypeGroup.Rows(i)(0).ToString.Replace("'", "''") & "', '" & ComponentTypeGroup.Rows(i)(1).ToString.Replace("'", "''") & "', " & ComponentTypeGroup.Rows(i)(2) & ", " & ComponentTypeGroup.Rows(i)(3) & ", " & ComponentTypeGroup.Rows(i)(4) & ", " & ComponentTypeGroup.Rows(i)(5) & ") "
                cmd = New OleDb.OleDbCommand(SqlStr, oConn)
                cmd.ExecuteNonQuery()
            End If
        Next
        ds.Dispose()
        ds = Nothing
        dv.Dispose()
        dv = Nothing
        SqlStr = Nothing
        ComponentTypeGroup.Dispose()
        ComponentTypeGroup = Nothing
        cmd.Dispose()
        cmd = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Assigns each component type to a group whose display name appears, case-insensitively,
    ''' inside the type name. For example, type "Pressure Relief Valve" matches group "Valve". When
    ''' several groups match, each match runs its own UPDATE, so the last matching group in table
    ''' order wins.
    ''' </summary>
    Public Function InsertComponentGroupIDInComponentTable() As Boolean
        Dim sqlstring As String
        Try
            sqlstring = "SELECT ComponentType from ComponentTypes"
            Dim dTable As New DataTable
            Dim oCmd As New OleDbCommand
            Dim oAdapt As New OleDbDataAdapter(sqlstring, oConn)
            oAdapt.Fill(dTable)

            sqlstring = "SELECT ID , GroupDisplayName from ComponentTypeGroup"
            Dim componentsGroupTable As New DataTable
            oAdapt = New OleDbDataAdapter(sqlstring, oConn)
            oAdapt.Fill(componentsGroupTable)
            For i As Integer = 0 To dTable.Rows.Count - 1
                For j As Integer = 0 To componentsGroupTable.Rows.Count - 1
                    ' Both sides are upper-cased before Contains, so "valve" in a group name still
                    ' matches "VALVE" in a type name; types that match no group keep their current
                    ' ComponentTypeGroupID.
                    If dTable.Rows(i).Item(0).ToString.ToUpper.Contains(componentsGroupTable.Rows(j).Item(1).ToString.ToUpper) Then
                        sqlstring = "Update ComponentTypes set ComponentTypeGroupID = " & componentsGroupTable.Rows(j).Item(0) & " Where ComponentType = '" & dTable.Rows(i).Item(0).ToString.Replace("'", "''") & "'"
                        oCmd = New OleDb.OleDbCommand(sqlstring, oConn)
                        oCmd.ExecuteNonQuery()
                    End If
                Next
            Next
            ' On any exception the Catch block swallows the error and the function returns its
            ' default value, False. Updates already executed stay in place.
            Return True
        Catch ex As Exception

        Finally

        End Try
    End Function
    ''' <summary>
    ''' A one-row query is enough to read the column set: Fill builds the table's columns even when
    ''' ComponentTypes has no rows.
    ''' </summary>
    Public Function AddColumnToTableComponentTypes() As Boolean
        'Adds the column ComponentTypeGroupID to ComponentTypes if it is missing
        Dim SqlStr As String = "Select TOP 1 * from ComponentTypes"
        Dim DataTable As New DataTable
        Dim oAdapt As New OleDbDataAdapter(SqlStr, oConn)
        oAdapt.Fill(DataTable)

        Dim index As Integer = DataTable.Columns.IndexOf("ComponentTypeGroupID")
        Dim cmd As New OleDbCommand
        ' The ALTER runs only when the column is absent, so repeated calls leave the schema
        ' unchanged.
        If index = -1 Then
            SqlStr = "ALTER TABLE ComponentTypes ADD ComponentTypeGroupID " + GetDataType("NUMBER") + ""
            cmd = New OleDb.OleDbCommand(SqlStr, oConn)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cmd = Nothing
            oAdapt.Dispose()
            oAdapt = Nothing
            DataTable.Dispose()
            DataTable = Nothing
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sets the group of one component type by group display name. If no group has that name,
    ''' ExecuteScalar returns Nothing, CInt turns it into 0 and the type's group ID is set to 0.
    ''' </summary>
    Public Function InsertValuesOfCompGroupId(ComponentType As String, ComponentGroup As String) As Boolean
        Dim SqlStr As String = "Select ID from ComponentTypeGroup Where GroupDisplayName= '" & Replace(ComponentGroup, "'", "''") & "'"
        Dim cmd As New OleDbCommand(SqlStr, oConn)
        Dim componentGroupID As Integer = CInt(cmd.ExecuteScalar)
        ' The type name is written as a double-quoted literal with inner double quotes doubled.
        ' This differs from the single-quoted literals used elsewhere in this class.
        SqlStr = "Update ComponentTypes set ComponentTypeGroupID = " & componentGroupID & " Where ComponentType=  """ & Replace(ComponentType, """", """""") & """"
        cmd = New OleDbCommand(SqlStr, oConn)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cmd = Nothing
        System.GC.Collect()
        Return True
    End Function
    ''' <summary>
    ''' Resolves the type ID from its name within ApplicationId, then sets its group ID directly to
    ''' CompGroup through the transacted command helper and returns that helper's result.
    ''' </summary>
    Public Function UpdateComponentTypesForMultiSelection(CompTypeName As String, CompGroup As Integer, ApplicationId As Integer) As Boolean
        Dim SqlStr As String
        'Component Type ID
        Dim CompTypeID As Integer = GetCompTypeIDFromCompType(CompTypeName, ApplicationId)
        'Query
        Dim tr As OleDbTransaction = Nothing
        SqlStr = "Update ComponentTypes Set ComponentTypeGroupID=" & CompGroup & " Where ComponentTypeID = " & CompTypeID
        Return TransactedCommandExicuteNonQuery(SqlStr, "", 0, 0)
    End Function

End Class
