' Runs schema upgrades and lookup queries against the component database through the shared OLE DB
' connection oConn. Each upgrade routine first checks whether its column is already there, using
' CheckIfColumnExists or a trial query, and alters a table only when the column is missing, so it
' can be rerun against an upgraded file. Column additions run as SQL through
' TransactedCommandExicuteNonQuery. Where a display setting is also needed, a separate DAO session
' opens the file at datapath to set it on the new field. The pump-motor adaptor searches build SQL
' text from their arguments, load it with FillUsingAdapterAndReturnDataTable, add optional
' property columns for the adaptor's component type, and then narrow the rows in memory.
Imports System.Data.OleDb
Imports HyDrawLibraryManager_AddGeometry
Imports HyDrawSystem.Utilities
Imports VestLocalization

Partial Public Class ComponentData
    Implements IDisposable


    ''' <summary>
    ''' Reads at most one row only to learn the column set of ComponentAccessories. When no ID
    ''' column is present, it adds an autonumber ID column whose SQL type name comes from
    ''' GetDataType. Returns True whether or not a column was added; a failing query or ALTER raises
    ''' an exception instead of returning False.
    ''' </summary>
    Public Function AddColumnInTableCompAccessories() As Boolean
        Dim strSQL As String
        strSQL = "Select TOP 1 * from ComponentAccessories"
        Dim dt As New DataTable
        Dim oDataAdapter As New OleDbDataAdapter(strSQL, oConn)
        oDataAdapter.Fill(dt)
        Dim colIndexID As Integer = dt.Columns.IndexOf("ID")
        Dim cmd As New OleDbCommand
        If colIndexID = -1 Then
            strSQL = "ALTER TABLE ComponentAccessories ADD ID " & GetDataType("COUNTER")

            cmd = New OleDbCommand(strSQL, oConn)

            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cmd = Nothing
            oDataAdapter.Dispose()
            oDataAdapter = Nothing
            dt.Dispose()
            dt = Nothing
        End If
        Return True

    End Function
    ''' <summary>
    ''' Decides whether the grouping upgrade has run by querying the ComponentTypeGroupID column. If
    ''' the column is missing, the provider raises an OleDbException and the method returns False.
    ''' Opens oConn if it was closed and leaves it open afterwards.
    ''' </summary>
    Public Function isDataAlreadyMigratedIn700() As Boolean
        Dim cmd As OleDbCommand
        Dim strSQL As String
        strSQL = "select ComponentTypeGroupID From ComponentTypes"
        Try
            If (oConn.State = ConnectionState.Closed) Then
                oConn.Open()
            End If
            cmd = New OleDbCommand(strSQL, oConn)
            ' The scalar result is discarded; only whether the statement succeeds matters.
            cmd.ExecuteScalar()

            Return True
        Catch odbex As OleDbException
            Return False
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Adds a component type only when no row already has the same name in its given, lower-case or
    ''' upper-case spelling; for "Valve" the three parameters are "Valve", "valve" and "VALVE". It
    ''' then links ten standard properties to the new type. Returns True only when the insert
    ''' succeeded; an existing match leaves ExecStatus at its default False.
    ''' </summary>
    Public Function InsertComponentTypeManifold(ByVal compType As String, ByVal compGroupID As Integer, ByVal compCode As String, ByVal hasSymbol As Boolean, ByVal ApplicationId As Integer) As Boolean
        ' This function is inserts new component type into the Componnettype table

        Dim ExecStatus As Boolean
        Dim cmd As New OleDbCommand
        Dim strSQL As String
        Dim count As Integer
        strSQL = "SELECT  Count (*) from ComponentTypes Where ComponentType = ? OR ComponentType= ? OR ComponentType= ?"
        cmd = New OleDbCommand(strSQL, oConn)
        cmd.Parameters.AddWithValue("@p1", compType)
        cmd.Parameters.AddWithValue("@p2", compType.ToLower)
        cmd.Parameters.AddWithValue("@p3", compType.ToUpper)
        count = cmd.ExecuteScalar
        If count = 0 Then
            ' Values are written into the SQL text with single quotes doubled, so a name such as
            ' O'Ring is stored as typed. HasSymbol is passed through GetBooleanValue rather than
            ' written directly.
            strSQL = "INSERT INTO ComponentTypes (ComponentType,ComponentCode,HasSymbol,ApplicationID,ComponentTypeGroupID) Values('" & compType.Replace("'", "''") & "','" & compCode.Replace("'", "''") & "'," & GetBooleanValue(hasSymbol) & "," & ApplicationId & ", " & compGroupID & ")"
            If TransactedCommandExicuteNonQuery(strSQL, "", 0, 0) Then

                ' The new ID is looked up by name and application after the insert, because the
                ' INSERT statement does not return it.
                Dim compTypeID As Integer = GetCompTypeIDFromCompType(compType, ApplicationId)
                ' Each property is found from its display name and attached with a third argument
                ' that rises from 0 for ModelCode to 9 for CatalogNumber, in the order listed
                ' here.
                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("ModelCode")), 0)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("BaseModel")), 1)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("PartNumber")), 2)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("Description")), 3)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("Manufacturer")), 4)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("Cost")), 5)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("AssemblyCost")), 6)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("ListPrice")), 7)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("ItemType")), 8)

                LinkPropertytoComponentType(compTypeID, GetPropertyID(GetPropertyDisplayname("CatalogNumber")), 9)

                ExecStatus = True
            Else
                ExecStatus = False
            End If
        Else

        End If

        Return ExecStatus
    End Function

    ''' <summary>
    ''' Returns the ID of the group with the given internal name. When no row matches, ExecuteScalar
    ''' returns Nothing, which converts to 0.
    ''' </summary>
    Public Function GetCompGroupId(ByVal CompGroupInternalName As String) As Integer

        Dim strSQL As String
        strSQL = "Select ID from ComponentTypeGroup Where GroupInternalName= ?"
        Dim cmd As New OleDbCommand(strSQL, oConn)
        cmd.Parameters.AddWithValue("@p1", CompGroupInternalName)
        Dim value As Integer = cmd.ExecuteScalar
        Return value
    End Function
    Public Function GetPumpMount() As DataTable

        Dim strSQL As String
        strSQL = "Select * From Pumpmount order by pumpmountID"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Pumpmount")
    End Function
    Public Function GetMotorFrameSize() As DataTable
        Dim strSQL As String
        strSQL = "Select * From ComponentFrameSize order by ModelCodeID"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponentFrameSize")

    End Function
    ''' <summary>
    ''' Unfiltered adaptor search. Loads every component whose type belongs to the MotorPumpAdapter
    ''' group and adds the optional properties of that group's first component type. It then keeps
    ''' only the rows that match the flange length, frame size and pump mount.
    ''' </summary>
    Public Function SelectPumpMotorAdaptor(ByVal FTFLength As Double, ByVal Framesize As String, ByVal pumpmount As String, ByVal appid As Integer) As DataTable
        Dim dt As DataTable
        Dim strSQL As String
        strSQL = "select C.ModelCodeID,C.ModelCode,C.Description, C.BaseModel, M.Manufacturer from components C,ComponentTypes CT,ComponentTypeGroup CG,Manufacturer M where C.componentTypeID = CT.ComponentTypeID and CT.ComponentTypeGroupID=CG.ID and C.ManufacturerID=M.ManufacturerID and CG.GroupInternalName='MotorPumpAdapter'"
        dt = FillUsingAdapterAndReturnDataTable(strSQL, "Adaptor")
        Dim ComptypeName As DataTable = GetComponentTypeFromComponentGroup("MotorPumpAdapter")
        ' If the group has no component type, Rows(0) throws instead of returning an empty result.
        Dim ComponentType As String = ComptypeName.Rows(0)(0)
        Dim CompTypeID As Integer = GetCompTypeIDFromCompType(ComponentType, appid)
        PopulateOptionalProperties(dt, CompTypeID, False)
        FilterSearchResultsforPumpMotorAdaptor(dt, FTFLength, Framesize, pumpmount, "")
        Return dt
    End Function
    ''' <summary>
    ''' Filtered adaptor search. IsModelCodeSearch selects the key column: ModelCode, or PartNumber
    ''' by joining ComponentPartNumber, and modelCodeorpartnumber is matched as a prefix of that
    ''' column. After the same in-memory filtering as the shorter overload, SearchCriteria and
    ''' SearchCondition are applied. Finally, every column except ModelCodeID is retitled from the
    ''' properties table.
    ''' </summary>
    Public Function SelectPumpMotorAdaptor(ByVal manufacturers() As String, ByVal modelCodeorpartnumber As String, ByVal FTFLength As Double, ByVal Framesize As String, ByVal pumpmount As String, ByVal SearchCriteria() As String, ByVal SearchCondition() As String, ByVal IsModelCodeSearch As Boolean, ByVal appid As Integer, ByVal isItalian As Boolean) As DataTable

        Dim dt As DataTable
        Dim strSQL As String
        If IsModelCodeSearch Then
            strSQL = "select C.ModelCodeID,C.ModelCode,C.Description, C.BaseModel, M.Manufacturer from components C,ComponentTypes CT,ComponentTypeGroup CG,Manufacturer M where C.componentTypeID = CT.ComponentTypeID and CT.ComponentTypeGroupID=CG.ID and C.ManufacturerID=M.ManufacturerID and CG.GroupInternalName='MotorPumpAdapter'"
        Else
            strSQL = "select C.ModelCodeID,CPT.PartNumber,C.Description, C.BaseModel, M.Manufacturer from components C,ComponentTypes CT,ComponentTypeGroup CG,Manufacturer M ,ComponentPartNumber CPT where C.ModelCodeID=CPT.ModelCodeID and C.componentTypeID = CT.ComponentTypeID and CT.ComponentTypeGroupID=CG.ID and C.ManufacturerID=M.ManufacturerID and CG.GroupInternalName='MotorPumpAdapter' "
        End If
        ' A single blank manufacturer adds no filter, a single name uses equality, and several
        ' names become an IN list; for example {"A","B"} appends and M.Manufacturer IN ('A','B').
        ' An empty array adds nothing. With UseSQLLibrary, each literal gets the N prefix so it is
        ' sent as Unicode text.
        If manufacturers.Length = 1 Then
            If Not manufacturers(0).Trim = String.Empty Then
                If UseSQLLibrary Then
                    strSQL = strSQL & " and M.Manufacturer=N'" & manufacturers(0).Replace("'", "''") & "'"
                Else
                    strSQL = strSQL & " and M.Manufacturer='" & manufacturers(0).Replace("'", "''") & "'"
                End If

            End If
        ElseIf manufacturers.Length > 1 Then
            If UseSQLLibrary Then
                strSQL = strSQL & " and M.Manufacturer IN (N'" & manufacturers(0).Replace("'", "''") & "'"
            Else
                strSQL = strSQL & " and M.Manufacturer IN ('" & manufacturers(0).Replace("'", "''") & "'"
            End If

            For i As Integer = 1 To manufacturers.Length - 1
                If UseSQLLibrary Then
                    strSQL = strSQL & ",N'" & manufacturers(i).Replace("'", "''") & "'"
                Else
                    strSQL = strSQL & ",'" & manufacturers(i).Replace("'", "''") & "'"
                End If

            Next
            strSQL = strSQL & ")"
        End If
        If IsModelCodeSearch Then
            ' Prefix match: "AB" becomes Like 'AB%'. This blank test does not trim, so a value of
            ' only spaces still adds a filter.
            If Not modelCodeorpartnumber = String.Empty Then
                If UseSQLLibrary Then
                    strSQL = strSQL & " and C.ModelCode Like N'" & modelCodeorpartnumber.Replace("'", "''") & "%'"
                Else
                    strSQL = strSQL & " and C.ModelCode Like '" & modelCodeorpartnumber.Replace("'", "''") & "%'"
                End If

            End If
        Else
            If Not modelCodeorpartnumber = String.Empty Then
                If UseSQLLibrary Then
                    strSQL = strSQL & " and CPT.PartNumber Like N'" & modelCodeorpartnumber.Replace("'", "''") & "%'"
                Else
                    strSQL = strSQL & " and CPT.PartNumber Like '" & modelCodeorpartnumber.Replace("'", "''") & "%'"
                End If

            End If
        End If
        dt = FillUsingAdapterAndReturnDataTable(strSQL, "Adaptor")
        Dim ComptypeName As DataTable = GetComponentTypeFromComponentGroup("MotorPumpAdapter")
        Dim ComponentType As String = ComptypeName.Rows(0)(0)
        Dim CompTypeID As Integer = GetCompTypeIDFromCompType(ComponentType, appid)
        PopulateOptionalProperties(dt, CompTypeID, False)
        FilterSearchResultsforPumpMotorAdaptor(dt, FTFLength, Framesize, pumpmount, "")
        ' FilterSearchResults is skipped when the earlier filters left no rows.
        If dt.Rows.Count > 0 Then
            FilterSearchResults(dt, SearchCriteria, SearchCondition, "")
        End If
        ' Builds the property lookup for every remaining column. For example, columns ModelCodeID,
        ' ModelCode and Description give where InternalName IN ('ModelCode' ,'Description' ).
        Dim strSql1 As String
        strSql1 = "Select InternalName,DisplayName from properties "
        Dim isFwhere As Boolean = True
        For Each col As DataColumn In dt.Columns
            If Not col.ColumnName = "ModelCodeID" Then
                If isFwhere Then
                    If UseSQLLibrary Then
                        strSql1 = strSql1 & " where InternalName IN (N'" & col.ColumnName & "' "
                    Else
                        strSql1 = strSql1 & " where InternalName IN ('" & col.ColumnName & "' "
                    End If

                    isFwhere = False
                Else
                    If UseSQLLibrary Then
                        strSql1 = strSql1 & ",N'" & col.ColumnName & "' "
                    Else
                        strSql1 = strSql1 & ",'" & col.ColumnName & "' "
                    End If

                End If

            End If

        Next
        strSql1 = strSql1 & ")"
        Dim dtPropDispName As DataTable
        dtPropDispName = FillUsingAdapterAndReturnDataTable(strSql1, "propDispname")
        For Each col As DataColumn In dt.Columns
            If Not col.ColumnName = "ModelCodeID" Then
                ' Each column needs a matching properties row, otherwise rowarray(0) throws. When
                ' isItalian is True the column keeps its internal name as its title; otherwise it
                ' is renamed to the display name. In both cases Namespace holds the internal name,
                ' so it can still be found after renaming.
                Dim rowarray As DataRow() = dtPropDispName.Select("InternalName ='" & col.ColumnName & "'")
                If Not isItalian Then col.ColumnName = rowarray(0)("DisplayName")
                col.Namespace = rowarray(0)("InternalName")
            End If

        Next

        PopulateDataSheet(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Resizes a column in place. For example, ("Components","ModelCode","VARCHAR",100) runs ALTER
    ''' TABLE Components ALTER COLUMN ModelCode VARCHAR(100). Returns the result of
    ''' TransactedCommandExicuteNonQuery.
    ''' </summary>
    Public Function UpdateTableSize(ByVal TableName As String, ByVal ColumnName As String, ByVal datatype As String, ByVal Size As Double) As Boolean
        Dim StrSql As String = "ALTER TABLE " & TableName & " ALTER COLUMN " & ColumnName & " " & datatype & "(" & Size & ")"
        Return TransactedCommandExicuteNonQuery(StrSql, "", 0, 0)

    End Function
    ''' <summary>
    ''' Loads all models of the type and adds its optional property columns. It then copies the rows
    ''' into an empty clone in reverse order and converts the values to UnitType. Any exception
    ''' yields Nothing.
    ''' </summary>
    Public Function SelectOrificeData(ByVal AppID As Integer, ByVal comTypeId As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable

        Try

            Dim table As DataTable = GetModelList(AppID, comTypeId, "", "", False, False, "", "")
            PopulateOptionalProperties(table, comTypeId, False)
            Dim TmpTab As DataTable = table.Clone()
            Dim I As Integer
            TmpTab.Rows.Clear()
            ' Walks backwards, so the last source row becomes the first copied row. Cells are
            ' copied by position into an Object array, which matches because the clone has the
            ' same columns as table.
            For I = table.Rows.Count - 1 To 0 Step -1
                Dim Rw(TmpTab.Columns.Count - 1) As Object
                For j As Integer = 0 To TmpTab.Columns.Count - 1
                    Rw(j) = (table.Rows(I)(j))
                Next
                TmpTab.Rows.Add(Rw)
            Next
            ' Conversion is applied to the copy only; table itself is not passed on.
            ChangeTableValuesToCurntUnit(TmpTab, UnitType)
            Return TmpTab
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Adds the IsSubSystems column to the ComponentTypes table.
    ''' </summary>
    ''' <remarks>This method is required to alter schema of tables.</remarks>
    Public Sub UpdateTablesToComponentDataForHyDrawCAD2018()
        ' Any failure is caught by the empty Catch and not reported, so the caller cannot tell
        ' whether the column and its display property were added.
        Try

            ' The whole step is skipped when the column already exists, so repeating the call
            ' changes nothing.
            If CheckIfColumnExists("ComponentTypes", "IsSubSystems") = False Then
                Dim strSQL As String
                Dim dbeTemp As New Microsoft.Office.Interop.Access.Dao.DBEngine
                Dim dbMain As Microsoft.Office.Interop.Access.Dao.Database
                Dim fldTemp2 As Microsoft.Office.Interop.Access.Dao.Field
                Dim prpTemp As Microsoft.Office.Interop.Access.Dao.Property
                ' The display property is set through DAO's TableDefs, so the file at datapath is
                ' opened a second time through DAO, next to oConn.
                dbMain = dbeTemp.Workspaces(0).OpenDatabase(datapath)
                strSQL = "ALTER TABLE ComponentTypes ADD IsSubSystems " & GetDataType("YESNO")
                TransactedCommandExicuteNonQuery(strSQL, "", 0, 0)

                ' The field is looked up only after the ALTER above has run; reversing the two
                ' steps would look for a field that does not exist yet.
                fldTemp2 = dbMain.TableDefs("ComponentTypes").Fields("IsSubSystems")
                prpTemp = fldTemp2.CreateProperty("DisplayControl", Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger, 106) ' 106 checkbox
                fldTemp2.Properties.Append(prpTemp)

                dbMain.Close()
                dbMain = Nothing
                fldTemp2 = Nothing
                dbeTemp = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Makes the same two-step change as the previous method, on ComponentTypeGroup. SQL adds the
    ''' column typed by GetDataType("YESNO"), then DAO sets its DisplayControl property, and errors
    ''' are likewise discarded.
    ''' </summary>
    Public Sub UpdateTablesToComponentDataForHyDrawCAD2018ComponentTypeGroup()
        Try


            If CheckIfColumnExists("ComponentTypeGroup", "IsSubSystems") = False Then
                Dim strSQL As String
                Dim dbeTemp As New Microsoft.Office.Interop.Access.Dao.DBEngine
                Dim dbMain As Microsoft.Office.Interop.Access.Dao.Database
                Dim fldTemp2 As Microsoft.Office.Interop.Access.Dao.Field
                Dim prpTemp As Microsoft.Office.Interop.Access.Dao.Property
                dbMain = dbeTemp.Workspaces(0).OpenDatabase(datapath)
                strSQL = "ALTER TABLE ComponentTypeGroup ADD IsSubSystems " & GetDataType("YESNO")
                TransactedCommandExicuteNonQuery(strSQL, "", 0, 0)

                fldTemp2 = dbMain.TableDefs("ComponentTypeGroup").Fields("IsSubSystems")
                prpTemp = fldTemp2.CreateProperty("DisplayControl", Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbInteger, 106) ' 106 checkbox
                fldTemp2.Properties.Append(prpTemp)

                dbMain.Close()
                dbMain = Nothing
                fldTemp2 = Nothing
                dbeTemp = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Checks the provider's table schema. In the OLE DB Tables restriction array, index 2 is the
    ''' table name; the other slots stay Nothing and match anything. It uses its own
    ''' ConnectionLineData connection, which is disposed in Finally even if GetSchema throws. The
    ''' table exists when at least one schema row comes back.
    ''' </summary>
    Public Function CheckIfTableExists(ByVal TableName As String) As Boolean
        Dim checkFilter(3) As System.String
        checkFilter(2) = TableName
        Dim conData As New ConnectionLineData("", Nothing, 0)
        Dim DT As DataTable
        Try
            DT = conData.oConn.GetSchema("Tables", checkFilter)
        Finally
            conData.Dispose()
        End Try
        If DT.Rows.Count() = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Fetches at most one row only to get the column set. Fill creates the columns even for an
    ''' empty table, so an empty table still gives the right answer. A missing table raises from
    ''' Fill rather than returning False.
    ''' </summary>
    Public Function CheckIfColumnExists(ByVal TableName As String, ByVal ColumnName As String) As Boolean
        Dim strSQL As String
        strSQL = "Select TOP 1 * from " & TableName & ""
        Dim dt As New DataTable
        Dim oDataAdapter As New OleDbDataAdapter(strSQL, oConn)
        oDataAdapter.Fill(dt)
        Dim colIndex As Integer = dt.Columns.IndexOf(ColumnName)
        If colIndex = -1 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns symbol-bearing types of one application that have the given subsystem flag. A
    ''' non-blank PartialCompType is matched anywhere in the name; for example "alv" becomes Like
    ''' '%alv%'.
    ''' </summary>
    Public Function GetComponentTypeWithPartialName(ByVal ApplicationId As Integer, ByVal IsSubSystem As Boolean, ByVal PartialCompType As String) As DataTable
        Dim strSql As String
        strSql = "Select ComponentTypeID,ComponentType,HasSymbol From ComponentTypes Where HasSymbol <> 0 and IsSubsystems = " & GetBooleanValue(IsSubSystem) & " and ApplicationID = " & ApplicationId
        If Not PartialCompType.Trim = String.Empty Then
            strSql = strSql & " and ComponentType Like '%" & PartialCompType.Replace("'", "''") & "%'"
        End If
        Return FillUsingAdapterAndReturnDataTable(strSql, "ComponentType")
    End Function
    ''' <summary>
    ''' Unlike the overload above, this applies no application filter and uses PartialCompType as
    ''' the whole Like pattern with no added wildcards. A plain "Valve" therefore matches only that
    ''' exact name.
    ''' </summary>
    Public Function GetComponentTypeWithPartialName(ByVal IsSubSystem As Boolean, ByVal PartialCompType As String) As DataTable
        Dim strSql As String
        strSql = "Select ComponentTypeID,ComponentType,HasSymbol From ComponentTypes Where HasSymbol <> 0 and IsSubsystems = " & GetBooleanValue(IsSubSystem)
        If Not PartialCompType.Trim = String.Empty Then
            strSql = strSql & " and ComponentType Like '" & PartialCompType.Replace("'", "''") & "'"
        End If
        Return FillUsingAdapterAndReturnDataTable(strSql, "ComponentType")
    End Function
    ''' <summary>
    ''' Creates the group only when its internal name is not yet registered. It returns True for an
    ''' existing group, so repeated calls succeed.
    ''' </summary>
    Public Function InsertValuesInComponentTypeGroupTableForOldSubSystem(ByVal GIntName As String, ByVal GDispName As String, ByVal IsSub As Boolean) As Boolean
        If IsComponentTypeGrpExist(GIntName) = False Then
            Return (InsertComponentGroup(GDispName, GIntName, True, True, False, False, IsSub))
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Inserts a new Components row rather than changing an existing one. MfgId is a String but is
    ''' placed in the SQL unquoted, so it must hold a numeric ID.
    ''' </summary>
    Public Function UpdateComponentsForSubSystem(ByVal ModelCode As String, ByVal MfgId As String, ByVal Desc As String, ByVal comtypId As Integer, ByVal BaseModel As String, ByVal appid As Integer) As Boolean
        Dim strsql As String
        If UseSQLLibrary Then
            strsql = "Insert into Components (ModelCode,ManufacturerID,Description,ComponentTypeID,BaseModel,ApplicationID) Values(N'" & ModelCode.Replace("'", "''") & "' ," & MfgId & ",N'" & Desc.Replace("'", "''") & "'," & comtypId & ",N'" & BaseModel.Replace("'", "''") & "'," & appid & ")"
        Else
            strsql = "Insert into Components (ModelCode,ManufacturerID,Description,ComponentTypeID,BaseModel,ApplicationID) Values('" & ModelCode.Replace("'", "''") & "' ," & MfgId & ",'" & Desc.Replace("'", "''") & "'," & comtypId & ",'" & BaseModel.Replace("'", "''") & "'," & appid & ")"
        End If

        Return TransactedCommandExicuteNonQuery(strsql, "", 0, 0)
    End Function
    ''' <summary>
    ''' Removes spaces, hyphens and underscores; for example "Pump - Motor_A" becomes "PumpMotorA".
    ''' No return type is declared, so the result comes back as Object.
    ''' </summary>
    Public Function RemoveSpacesCharString(ByVal myString As String)
        myString = myString.Replace(" ", "")
        myString = myString.Replace("-", "")
        myString = myString.Replace("_", "")
        Return myString
    End Function
    ''' <summary>
    ''' The argument is matched against the group's internal name, not against a component type
    ''' name.
    ''' </summary>
    Public Function GetComponentTypeGroupID(ByVal ComponentType As String) As Integer
        Dim strSQL As String = "SELECT ID from ComponentTypeGroup where GroupInternalName ='" & ComponentType.Replace("'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(strSQL)
    End Function
    ''' <summary>
    ''' Runs the FUpdateData upgrade only when the MediumCode column is absent, and returns True in
    ''' every case. oPath is passed to FUpdateData unchanged.
    ''' </summary>
    Public Function UpdatetoCAD2019(Optional ByVal oPath As String = "") As Boolean
        If IsDataAlreadyMigratedInCAD2019() = False Then
            Dim f As New FUpdateData(oPath)
            f.UpdateforCAD2019()
        End If
        Return True
    End Function
    ''' <summary>
    ''' The MediumCode column on ComponentTypeGroup marks this upgrade as done. An OleDbException,
    ''' such as one for a missing table, counts as not migrated.
    ''' </summary>
    Public Function IsDataAlreadyMigratedInCAD2019() As Boolean
        Dim strSQL As String
        strSQL = "SELECT * FROM ComponentTypeGroup"
        Try
            If (oConn.State = ConnectionState.Closed) Then
                oConn.Open()
            End If
            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(strSQL, "tempTable")
            If (dt.Columns.Contains("MediumCode")) Then
                Return True
            Else
                Return False
            End If
        Catch odbex As OleDbException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Order matters: the column must exist before UpdateMediumCode writes values into it.
    ''' </summary>
    Public Sub UpdateComponentTypeGroupTableForHyDrawCAD2019()
        AddMediumCodeColumn()
        UpdateMediumCode()
    End Sub
    ''' <summary>
    ''' Adds the MediumCode text column only when it is absent; any failure is caught and discarded.
    ''' </summary>
    Private Sub AddMediumCodeColumn()
        Try
            If CheckIfColumnExists("ComponentTypeGroup", "MediumCode") = False Then
                Dim strSQL As String
                Dim dbeTemp As New Microsoft.Office.Interop.Access.Dao.DBEngine
                Dim dbMain As Microsoft.Office.Interop.Access.Dao.Database
                strSQL = "ALTER TABLE ComponentTypeGroup ADD MediumCode VARCHAR"
                TransactedCommandExicuteNonQuery(strSQL, "", 0, 0)
                dbMain = dbeTemp.Workspaces(0).OpenDatabase(datapath)
                dbMain.Close()
                dbMain = Nothing
                dbeTemp = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Derives each group's MediumCode from its three medium flags: H for hydraulic, P for
    ''' pneumatic and E for electrical. A group with exactly one flag gets that letter, a group with
    ''' several is passed to AddNewRowsForMultipleComponentGroupType, and a group with none is left
    ''' unchanged. For example, a group with only IsHydraulic set gets MediumCode='H'.
    ''' </summary>
    Private Sub UpdateMediumCode()
        Dim strSQL As String
        strSQL = "SELECT * FROM ComponentTypeGroup"

        Try
            If (oConn.State = ConnectionState.Closed) Then
                oConn.Open()
            End If
            ' The table is read once before the loop, so rows that
            ' AddNewRowsForMultipleComponentGroupType adds are not in this snapshot and are not
            ' visited.
            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(strSQL, "tempTable")
            For Each r As DataRow In dt.Rows
                Dim mediumList As New Collection
                If r.Item("IsHydraulic") = True Then
                    mediumList.Add("H")
                End If
                If r.Item("IsPneumatic") = True Then
                    mediumList.Add("P")
                End If
                If r.Item("IsElectrical") = True Then
                    mediumList.Add("E")
                End If
                If (mediumList.Count > 1) Then
                    AddNewRowsForMultipleComponentGroupType(mediumList, r)
                ElseIf (mediumList.Count = 1) Then
                    ' Collection is 1-based, so Item(1) is its single letter.
                    strSQL = "UPDATE ComponentTypeGroup SET MediumCode='" & mediumList.Item(1) & "' WHERE ID=" & r.Item("ID")
                    TransactedCommandExicuteNonQuery(strSQL, "", 0, 0)
                End If
                mediumList = Nothing
            Next
        Catch ex As Exception
            ' The MediumCode column already marks the database as migrated, so the error is passed
            ' to the caller rather than hidden.
            Throw
        End Try
    End Sub
End Class
