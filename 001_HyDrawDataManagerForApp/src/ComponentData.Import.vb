Imports VestLocalization
Imports System.Data.OleDb
Imports System.Text
Imports HyDrawDataManagerForApp.DataManager
Imports HyDrawDataManagerForApp.Documentmanager
Imports HyDrawSystem
Imports System.Security.Cryptography
Imports HyDrawDataManagerForApp.SchematicManager

Imports HyDrawDataManagerForApp.FavoritesManager
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports HyDrawDataManagerForApp.Calculation
Imports System.ComponentModel

Partial Public Class ComponentData : Implements IDisposable


    ''' <summary>
    ''' Each code in componentGroups is handled in collection order. The first H, P or E turns the
    ''' existing group row into a single-medium group: it sets MediumCode and clears the other two
    ''' medium flags. Each later code instead creates a sibling group and moves that medium's
    ''' component types into it. For example, {"H","P"} on group "Valve" makes Valve hydraulic and
    ''' adds "ValveP", and the types with ApplicationID 2 move to it. Other strings are skipped and
    ''' leave the flag unchanged.
    ''' </summary>
    Private Sub AddNewRowsForMultipleComponentGroupType(ByVal componentGroups As Collection, ByVal row As DataRow)

        Dim osql As String
        ' This stays False until the first recognised medium code has reused the original row, and
        ' every code after that creates a new row.
        Dim ComponentGroupIsAvailable As Boolean = False

        For Each strItem As String In componentGroups
            Select Case strItem
                Case "H"
                    If ComponentGroupIsAvailable Then
                        ' The new row's internal name is the original name plus "H". It keeps the
                        ' display name and the accessory and subsystem flags, and sets IsHydraulic
                        ' only.
                        osql = "INSERT INTO ComponentTypeGroup " & _
                                    "(GroupInternalName,GroupDisplayName,IsHydraulic,IsPneumatic,IsElectrical,IsAccessory,IsSubSystems,MediumCode) " & _
                                     "VALUES('" & row("GroupInternalName").ToString().Replace("'", "''") & "H" & "','" & _
                                                        row("GroupDisplayName").ToString().Replace("'", "''") & "'," & _
                                                        GetBooleanValue(True) & "," & _
                                                        GetBooleanValue(False) & "," & _
                                                        GetBooleanValue(False) & "," & _
                                                        GetBooleanValue(row("IsAccessory")) & "," & _
                                                        GetBooleanValue(row("IsSubSystems")) & "," & _
                                                        "'H')"
                        TransactedCommandExicuteNonQuery(osql)

                        ' The new ID is read back by the suffixed internal name, so that name is
                        ' expected to match only the row just inserted.
                        osql = "SELECT ID FROM ComponentTypeGroup " & _
                                     "WHERE GroupInternalName ='" & row("GroupInternalName").ToString().Replace("'", "''") & "H'"
                        Dim CmptGrpId As Integer = GetValueUsingCommandExecuteScalar(osql)

                        ' row("ID") is still the original group's ID, so only hydraulic types
                        ' (ApplicationID 1) leave it and any other types stay behind.
                        osql = "UPDATE ComponentTypes " & _
                                    "SET ComponentTypeGroupID=" & CmptGrpId & " WHERE ComponentTypeGroupID=" & row("ID") & " AND ApplicationID= 1"

                        TransactedCommandExicuteNonQuery(osql)
                    Else
                        ' The original row is kept for this medium. IsHydraulic is not written
                        ' here, so it keeps whatever value the row already had.
                        osql = "UPDATE ComponentTypeGroup " & _
                                    "Set MediumCode='H', IsPneumatic=" & GetBooleanValue(False) & ", IsElectrical=" & GetBooleanValue(False) & " WHERE GroupInternalName='" & row("GroupInternalName").ToString().Replace("'", "''") & "'"

                        TransactedCommandExicuteNonQuery(osql)
                        ComponentGroupIsAvailable = True
                    End If

                Case "P"

                    If ComponentGroupIsAvailable Then
                        osql = "INSERT INTO ComponentTypeGroup " & _
                                    "(GroupInternalName,GroupDisplayName,IsHydraulic,IsPneumatic,IsElectrical,IsAccessory,IsSubSystems,MediumCode) " & _
                                     "VALUES('" & row("GroupInternalName").ToString().Replace("'", "''") & "P" & "','" & _
                                                         row("GroupDisplayName").ToString().Replace("'", "''") & "'," & _
                                                         GetBooleanValue(False) & "," & _
                                                         GetBooleanValue(True) & "," & _
                                                         GetBooleanValue(False) & "," & _
                                                         GetBooleanValue(row("IsAccessory")) & "," & _
                                                         GetBooleanValue(row("IsSubSystems")) & "," & _
                                                         "'P')"
                        TransactedCommandExicuteNonQuery(osql)

                        osql = "SELECT ID FROM ComponentTypeGroup " & _
                                     "WHERE GroupInternalName ='" & row("GroupInternalName").ToString().Replace("'", "''") & "P'"
                        Dim CmptGrpId As Integer = GetValueUsingCommandExecuteScalar(osql)

                        ' This moves only pneumatic types (ApplicationID 2) from the original
                        ' group to the new "P" row.
                        osql = "UPDATE ComponentTypes " & _
                                      "SET ComponentTypeGroupID=" & CmptGrpId & " WHERE ComponentTypeGroupID=" & row("ID") & " AND ApplicationID= 2"

                        TransactedCommandExicuteNonQuery(osql)
                    Else

                        osql = "UPDATE ComponentTypeGroup " & _
                                    "Set MediumCode='P', IsHydraulic=" & GetBooleanValue(False) & ", IsElectrical=" & GetBooleanValue(False) & " WHERE GroupInternalName='" & row("GroupInternalName").ToString().Replace("'", "''") & "'"

                        TransactedCommandExicuteNonQuery(osql)
                        ComponentGroupIsAvailable = True
                    End If


                Case "E"

                    If ComponentGroupIsAvailable Then
                        osql = "INSERT INTO ComponentTypeGroup " & _
                                     "(GroupInternalName,GroupDisplayName,IsHydraulic,IsPneumatic,IsElectrical,IsAccessory,IsSubSystems,MediumCode) " & _
                                     "VALUES('" & row("GroupInternalName").ToString().Replace("'", "''") & "E" & "','" & _
                                                       row("GroupDisplayName").ToString().Replace("'", "''") & "'," & _
                                                       GetBooleanValue(False) & "," & _
                                                       GetBooleanValue(False) & "," & _
                                                       GetBooleanValue(True) & "," & _
                                                       GetBooleanValue(row("IsAccessory")) & "," & _
                                                       GetBooleanValue(row("IsSubSystems")) & "," & _
                                                       "'E')"

                        TransactedCommandExicuteNonQuery(osql)

                        osql = "SELECT ID FROM ComponentTypeGroup " & _
                                       "WHERE GroupInternalName ='" & row("GroupInternalName").ToString().Replace("'", "''") & "E'"
                        Dim CmptGrpId As Integer = GetValueUsingCommandExecuteScalar(osql)

                        ' This moves only electrical types (ApplicationID 3) from the original
                        ' group to the new "E" row.
                        osql = "UPDATE ComponentTypes " & _
                                     "SET ComponentTypeGroupID=" & CmptGrpId & " WHERE ComponentTypeGroupID=" & row("ID") & " AND ApplicationID= 3"

                        TransactedCommandExicuteNonQuery(osql)
                    Else
                        osql = "UPDATE ComponentTypeGroup " & _
                                     "Set MediumCode='E', IsHydraulic=" & GetBooleanValue(False) & ", IsPneumatic=" & GetBooleanValue(False) & " WHERE GroupInternalName='" & row("GroupInternalName").ToString().Replace("'", "''") & "'"

                        TransactedCommandExicuteNonQuery(osql)
                        ComponentGroupIsAvailable = True
                    End If

            End Select
        Next

    End Sub

    ''' <summary>
    ''' No return type is declared, so callers receive an Object. A missing row, where the scalar
    ''' converts to Nothing, gives an empty string, and so does any exception during the lookup or
    ''' the conversion.
    ''' </summary>
    Public Function GetMediumCode(ByVal componentGroup As String)
        Try
            Dim oValue As String = String.Empty
            Dim osql As String = "SELECT MediumCode FROM ComponentTypeGroup " & _
                                    "WHERE GroupInternalName ='" & Replace(componentGroup, "'", "''") & "'"
            oValue = CStr(GetValueUsingCommandExecuteScalar(osql))
            If oValue Is Nothing Then
                Return String.Empty
            Else
                Return oValue
            End If
        Catch ex As System.Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' The name is matched exactly after quotes are doubled, and the result is whatever the string
    ''' scalar helper returns for the first matching row.
    ''' </summary>
    Public Function GetComponentCodeFromComponentType(ByVal ComponentType As String) As String
        Dim osql As String = "Select ComponentCode From ComponentTypes Where ComponentType = '" & Replace(ComponentType, "'", "''") & "'"
        Return GetStringValueUsingCommandExecuteScalar(osql)
    End Function
    ''' <summary>
    ''' Each statement looks in the catalog views for a check constraint of that name in the dbo
    ''' schema and drops it only if it is found. A second run finds nothing and changes nothing.
    ''' </summary>
    Public Sub RemoveZeroLengthConstraints()
        Dim osql As String = "If EXISTS(SELECT * FROM sys.objects so JOIN sys.schemas sc ON so.schema_id = sc.schema_id WHERE so.name = N'SSMA_CC$DisplayPropertyInfo$Prefix$disallow_zero_length' AND sc.name = N'dbo' AND type in (N'C'))"
        osql += "ALTER TABLE DisplayPropertyInfo DROP CONSTRAINT [SSMA_CC$DisplayPropertyInfo$Prefix$disallow_zero_length]"
        TransactedCommandExicuteNonQuery(osql)


        osql = "If EXISTS(SELECT * FROM sys.objects so JOIN sys.schemas sc ON so.schema_id = sc.schema_id WHERE so.name = N'SSMA_CC$DisplayPropertyInfo$Suffix$disallow_zero_length' AND sc.name = N'dbo' AND type in (N'C'))"
        osql += "ALTER TABLE DisplayPropertyInfo DROP CONSTRAINT [SSMA_CC$DisplayPropertyInfo$Suffix$disallow_zero_length]"

        TransactedCommandExicuteNonQuery(osql)

    End Sub

    ''' <summary>
    ''' Builds a property set for one model from the property metadata of the database file at path.
    ''' A blank model code or a compTypeID of 0 gives an empty set. Each metadata row, in sort-key
    ''' order, becomes a PropertySpec whose value is either the model code itself or the stored
    ''' value found for modelcodeID.
    ''' </summary>
    Public Function GetModelPropertiesImport(ByVal CompleteModelcode As String, ByVal unitType As Utilities.EnumUnitType, _
                                        ByVal modelcodeID As Integer, ByVal compTypeID As Integer, ByVal path As String) As Properties


        Dim oProperties As Properties = New Properties

        If CompleteModelcode.Trim = String.Empty Then
            Return oProperties
        End If
        If compTypeID = 0 Then
            Return oProperties
        End If
        'Get Model Properties
        Dim property_dt As DataTable = GetComponentModelPropertiesImport(compTypeID, path)

        For index As Integer = 0 To property_dt.Rows.Count - 1
            Dim oproperty As PropertySpec = New PropertySpec

            oproperty.InternalName = CStr(property_dt.Rows(index)("InternalName"))
            oproperty.Displayable = CBool(property_dt.Rows(index)("DisplayProperty"))
            oproperty.Visible = CBool(property_dt.Rows(index)("IsVisible"))
            oproperty.SortKey = CInt(property_dt.Rows(index)("SortKey"))
            oproperty.Datatype = CInt(property_dt.Rows(index)("PropertyDataType"))
            oproperty.UnitCategory = CInt(property_dt.Rows(index)("UnitCategory"))

            ' For engineering numbers, the default unit of the row's category is appended to the
            ' name in braces. For example, "Flow" with unit "U" becomes "Flow {U}". A blank unit
            ' leaves the plain display name.
            If oproperty.Datatype = PropertySpec.EnumDataType.NumericEng Then
                Dim unitcat As Integer = CInt(property_dt.Rows(index)("UnitCategory"))
                Dim unitName As String = mvarHyDrawGenData.GetDefaultUnit(unitcat, unitType)
                If unitName.Trim = String.Empty Then
                    oproperty.Name = CStr(property_dt.Rows(index)("DisplayName"))
                Else
                    oproperty.Name = CStr(property_dt.Rows(index)("DisplayName") & " {" & unitName & "}")
                End If

            Else
                oproperty.Name = CStr(property_dt.Rows(index)("DisplayName"))
            End If
            ' The model code value is taken from the argument, not the database. The name check is
            ' case-insensitive.
            If oproperty.InternalName.ToUpper = "MODELCODE" Then
                oproperty.Value = CompleteModelcode
            Else
                ' Stored values are fetched by model code ID. An empty result leaves Value as the
                ' new PropertySpec had it, and a non-empty one goes through the unit conversion
                ' for the given unit type.
                Dim OPropertyVal As String = GetCustPropDataByModelCodeID(modelcodeID, oproperty.InternalName)

                If OPropertyVal <> "" Then
                    oproperty.Value = CStr(ConvertValueFromCurntUnitToDataBaseUnit(oproperty.InternalName, OPropertyVal, unitType))
                End If
            End If

            ' This is set only after Value is final, so it holds the model code, the converted
            ' value, or the untouched default.
            oproperty.InitalValue = oproperty.Value

            oProperties.AddProperty(oproperty)
            oproperty = Nothing

        Next

        Return oProperties
    End Function

    ''' <summary>
    ''' Properties and ComponentProperties are joined on PropertyId in the WHERE clause. Any
    ''' exception, including a failed connection open, gives an empty ModelProperties table, so
    ''' GetModelPropertiesImport then adds no properties.
    ''' </summary>
    Public Function GetComponentModelPropertiesImport(ByVal comTypeId As Integer, ByVal Path As String) As DataTable
        Try
            Dim osql As String
            osql = "Select ComponentProperties.PropertyID, InternalName,DisplayName,DisplayProperty,UseMasterList, PropertyDataType, UnitCategory, ComponentProperties.SortKey,ComponentProperties.IsVisible,MandatoryItem,TableName,LinkedTableName,InternalFieldName " & _
                                       "FROM Properties, ComponentProperties Where ComponentProperties.ComponentTypeId=" & comTypeId
            osql += " And ComponentProperties.PropertyId=Properties.PropertyId order by sortkey"

            Return FillUsingAdapterAndReturnDataTableImport(osql, "ModelProperties", Path)

        Catch ex As Exception
            Return New DataTable("ModelProperties")
        End Try
    End Function

    Private Function FillUsingAdapterAndReturnDataTableImport(ByVal sqlselectCommand As String, ByVal TableName As String, ByVal Path As String) As System.Data.DataTable

        ' The connection string is built directly from Path, so Path must be the full file name of
        ' the database to read.
        Dim dbPath As String = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" & Path
        ' The shared oConn is closed and replaced, and it stays pointed at the file at Path after
        ' this returns. Later calls that use oConn directly, such as
        ' GetIdByComponentTypeGroupInternalName, run against that file.
        If Not oConn Is Nothing Then oConn.Close()
        oConn = New OleDbConnection(dbPath)
        oConn.Open()

        Dim oDataTable = New DataTable(TableName)

        ' An OleDbException during Fill is swallowed, and the table is returned with whatever rows
        ' it holds. Other exceptions reach the caller.
        Try
            Using oDataAdapter As New OleDbDataAdapter(sqlselectCommand, oConn)
                oDataAdapter.Fill(oDataTable)
            End Using
            Return oDataTable
        Catch ex As OleDbException

        Finally

        End Try

        Return oDataTable

    End Function


    ''' <summary>
    ''' Parsing uses the invariant culture with Float style, so only a dot is the decimal separator
    ''' and exponents are allowed. "12.5" and "1e3" pass, but "1,5" fails. TryParse also accepts the
    ''' NaN and infinity symbols, so these are rejected explicitly, which leaves only finite
    ''' numbers.
    ''' </summary>
    Private Function IsSqlNumber(ByVal value As String) As Boolean
        Dim number As Double
        If Not Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
            Return False
        End If
        Return Not (Double.IsNaN(number) OrElse Double.IsInfinity(number))
    End Function

    ''' <summary>
    ''' Writes one property value for a model into that property's per-model table. A master-list
    ''' property stores the ID of the value in its master table. Any other property is written by
    ''' type, as YesNo, numeric, currency or text. An UPDATE is used when the model already has a
    ''' row and an INSERT otherwise. The result is the outcome of the single statement run.
    ''' </summary>
    Public Function UpdatePropertyValueImport(ByVal InternalName As String, ByVal modelCodeID As String, _
                                      ByVal oValue As String) As Boolean
        Dim modelCodeNumber As Long
        ' The ID must parse as an integer. It is then rewritten in invariant form, so " 0042"
        ' becomes "42" before it is placed in the SQL.
        If Not Long.TryParse(modelCodeID, NumberStyles.Integer, CultureInfo.InvariantCulture, modelCodeNumber) Then
            Return False
        End If
        modelCodeID = modelCodeNumber.ToString(CultureInfo.InvariantCulture)
        ' Quotes are doubled once here for the SQL literals. The master-list branch undoes this,
        ' because GetMasterPropertyID receives the raw value.
        oValue = oValue.Replace("'", "''")
        Dim oinputsql As String
        Dim ModelCodeTable As String = String.Empty
        Dim ColumnName As String = String.Empty
        ' GetTableName returns the master table name and fills ModelCodeTable and ColumnName by
        ' reference. All three are used below.
        Dim PropTableName As String = GetTableName(InternalName, ModelCodeTable, ColumnName)

        Dim osql As String
        If IsPRopertyHasMasterList(InternalName) Then
            'Get ID from Master property table and update
            Dim masterValueID As Integer
            masterValueID = GetMasterPropertyID(PropTableName, ColumnName, _
                                        oValue.Replace("''", "'"), String.Empty, 0, 0)


            ' The per-model table has ModelCodeID as its key, so an existing row must be updated
            ' rather than inserted again.
            If IsPropertyLinkedToModelCode(ModelCodeTable, modelCodeID) Then
                osql = "Update " & ModelCodeTable & " Set " & InternalName & "ID" & " = " & _
                    masterValueID & " Where ModelCodeID = " & modelCodeID

                If TransactedCommandExicuteNonQuery(osql) Then
                    Return True
                Else
                    Return False
                End If
            Else
                osql = "Insert into " & ModelCodeTable & "(ModelCodeID," & InternalName & "ID" & _
                    ") Values(" & modelCodeID & "," & masterValueID & ")"

                If TransactedCommandExicuteNonQuery(osql) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            If IsPropertyLinkedToModelCode(ModelCodeTable, modelCodeID) Then

                If IsYesNoProperty(InternalName) Then
                    ' The value is compared case-insensitively with the localised word for Yes.
                    ' Anything else, including an empty string, is stored as No.
                    If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                        oValue = "Yes"
                    Else
                        oValue = "No"
                    End If
                    osql = "Update " & ModelCodeTable & " Set " & InternalName & " = " & _
                        oValue & " Where ModelCodeID = " & modelCodeID
                ElseIf IsNumericProperty(InternalName) Then
                    ' Commas become dots before validation, so "1,5" becomes "1.5" and passes.
                    ' "1,234.5" becomes "1.234.5" and is rejected with False before any SQL runs.
                    If oValue.Contains(",") Then
                        oValue = oValue.Replace(",", ".")
                    End If
                    If Not IsSqlNumber(oValue) Then
                        Return False
                    End If

                    If (System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = ",") And (oValue.Contains(",")) Then
                        osql = "Update " & ModelCodeTable & " Set " & InternalName & " = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    Else
                        osql = "Update " & ModelCodeTable & " Set " & InternalName & " = " & _
                               oValue & " Where ModelCodeID = " & modelCodeID
                    End If
                ElseIf IsPropertyCurencyType(InternalName) Then
                    If oValue.Contains(",") Then
                        oValue = oValue.Replace(",", ".")
                    End If
                    If Not IsSqlNumber(oValue) Then
                        Return False
                    End If
                    ' The value, now dot-separated, is written as a quoted literal when the
                    ' current culture's decimal separator is a comma. Otherwise it is written as a
                    ' bare number.
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        osql = "Update " & ModelCodeTable & " Set " & InternalName & " = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    Else
                        osql = "Update " & ModelCodeTable & " Set " & InternalName & " = " & _
                                               oValue & " Where ModelCodeID = " & modelCodeID
                    End If
                Else
                    ' Every other type is stored as a quoted string, with its quotes already
                    ' doubled.
                    osql = "Update " & ModelCodeTable & " Set " & InternalName & " = '" & _
                        oValue & "' Where ModelCodeID = " & modelCodeID
                End If

                If TransactedCommandExicuteNonQuery(osql) Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' There is no row for this model yet, so each type builds an INSERT with the same
                ' value handling as the UPDATE branch above.
                If IsYesNoProperty(InternalName) Then
                    If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                        oValue = "Yes"
                    Else
                        oValue = "No"
                    End If
                    oinputsql = "Insert into " & ModelCodeTable & "(ModelCodeID," & InternalName & _
                        ") Values(" & modelCodeID & "," & oValue & ")"
                ElseIf IsNumericProperty(InternalName) Then
                    If oValue.Contains(",") Then
                        oValue = oValue.Replace(",", ".")
                    End If
                    If Not IsSqlNumber(oValue) Then
                        Return False
                    End If
                    If (System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = ",") And (oValue.Contains(",")) Then
                        oinputsql = "Insert into " & ModelCodeTable & "(ModelCodeID," & InternalName & _
                        ") Values(" & modelCodeID & ",'" & oValue & "')"

                    Else
                        oinputsql = "Insert into " & ModelCodeTable & "(ModelCodeID," & InternalName & _
                                               ") Values(" & modelCodeID & "," & oValue & ")"
                    End If
                ElseIf IsPropertyCurencyType(InternalName) Then
                    If oValue.Contains(",") Then
                        oValue = oValue.Replace(",", ".")
                    End If
                    If Not IsSqlNumber(oValue) Then
                        Return False
                    End If
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        oinputsql = "Insert into " & ModelCodeTable & "(ModelCodeID," & InternalName & _
                        ") Values(" & modelCodeID & ",'" & oValue & "')"
                    Else
                        oinputsql = "Insert into " & ModelCodeTable & "(ModelCodeID," & InternalName & _
                           ") Values(" & modelCodeID & "," & oValue & ")"
                    End If
                Else
                    oinputsql = "Insert into " & ModelCodeTable & "(ModelCodeID," & InternalName & _
                        ") Values(" & modelCodeID & ",'" & oValue & "')"
                End If

                If TransactedCommandExicuteNonQuery(oinputsql) Then
                    Return True
                Else
                    Return False
                End If
            End If

        End If

    End Function

    ''' <summary>
    ''' The description and main-folder IDs are fetched first, because the subfolder lookup needs
    ''' the main folder's ID. The result reflects only the final Document insert, not the three
    ''' helper calls.
    ''' </summary>
    Public Function InsertDocumentsCopy(ByVal FileName As String, _
                                    ByVal description As String, _
                                    ByVal subFolder As String, _
                                    ByVal mainFolder As String, _
                                    ByVal isWebFolder As Boolean) As Boolean
        Dim DescriptionID As Integer = InsertDocsDescription(description)
        Dim MainFolderID As Integer = InsertDocsMainFolder(mainFolder, isWebFolder)
        Dim SubFolderID As Integer = InsertDocsSubFolder(subFolder, MainFolderID)

        Dim osql As String = "Insert Into Document(FileName,DescriptionID,SubFolderId) Values('" & Replace(FileName, "'", "''") & "'," & DescriptionID & "," & SubFolderID & ")"

        Dim flag As Boolean = TransactedCommandExicuteNonQuery(osql)

        Return flag
    End Function
    ''' <summary>
    ''' This runs on the shared oConn without a transaction. When no row matches, ExecuteScalar
    ''' returns Nothing, which becomes 0 as an Integer. Any exception also gives 0.
    ''' </summary>
    Public Function GetIdByComponentTypeGroupInternalName(ByVal GrpItnname As String) As Integer
        Try
            Dim QureyString As String = "Select ID FROM ComponentTypeGroup where GroupInternalName='" & Replace(GrpItnname, "'", "''") & "'"
            Dim oCommand As OleDbCommand = New OleDbCommand(QureyString, oConn)
            Return oCommand.ExecuteScalar
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' The IDs are returned as a one-column table from the fill helper. Any exception gives an
    ''' empty table with no columns.
    ''' </summary>
    Public Function GetCompTypeIdByCompTypeGroupId(ByVal CmpGrpId As Integer) As DataTable
        Try
            Dim QureyString As String = "Select ComponentTypeID FROM ComponentTypes where ComponentTypeGroupID=" & CStr(CmpGrpId) & ""
            Dim oCommand As OleDbCommand = New OleDbCommand(QureyString, oConn)
            Dim _dt As DataTable = FillUsingAdapterAndReturnDataTable(QureyString, "tempTable")
            Return _dt
        Catch ex As Exception
            Return New DataTable
        End Try

    End Function
End Class
