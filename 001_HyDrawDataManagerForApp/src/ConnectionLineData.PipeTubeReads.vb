' Reads and edits the tables that tie connection line types to their model, design and display
' properties, ties connection types to line types, and queries the pipe, tube and hose size
' catalogue. Every method builds its SQL by joining text and passes it to
' FillUsingAdapterAndReturnDataTable for reads or TransactedCommandExicuteNonQuery for writes.
' Most reads find a line type through a subquery on LineTypeInternalName and, when nothing comes
' back, run the same text again against the LineType column. The catalogue query with extra
' properties left-joins one table per property, named "TableName" plus the property, but only when
' CheckIfTableExists finds that table.
Imports System.Data.OleDb
Imports System.Data
Imports Microsoft.VisualBasic.FileIO.FileSystem
Partial Public Class ConnectionLineData
    Implements IDisposable

    ''' <summary>
    ''' Returns the model properties linked to a line type as PropertySpec entries in SortKey order.
    ''' It reads ConnectionProperty joined to LinkedPhysicalConnectionModelProperties on PropertyID.
    ''' </summary>
    Public Function GetConnectionModelPropertiesForPhysicalConnectionChanged(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType, ByVal LineType As String) As HyDrawSystem.Properties
        Dim strSQL As String
        strSQL = "SELECT distinct InternalName,DisplayName,PropertyDataType,DisplayProperty,UnitCategory,LinkedPhysicalConnectionModelProperties.SortKey FROM ConnectionProperty,LinkedPhysicalConnectionModelProperties"
        strSQL = strSQL + " WHERE ConnectionProperty.PropertyId = LinkedPhysicalConnectionModelProperties.PropertyID" + " And LinkedPhysicalConnectionModelProperties.LineTypeID="
        ' Doubling each single quote keeps the name inside the SQL literal, so Don't becomes
        ' 'Don''t'. The subquery turns the name into the LineTypeID that the link table is keyed
        ' on.
        Dim LineTypeIDStr As String = "(Select LineTypeID From ConnectionLineType where LineTypeInternalName ='" + Replace(LineType, "'", "''") + "')"
        strSQL = strSQL + LineTypeIDStr
        strSQL = strSQL + " order by LinkedPhysicalConnectionModelProperties.SortKey"
        Dim oDataTable As DataTable = FillUsingAdapterAndReturnDataTable(strSQL, "ConnectionModelPropertiesPhysicalConnectionChanged")
        ' When the lookup by internal name gives no table or no rows, every LineTypeInternalName
        ' in the text becomes LineType and the query runs again. The caller may therefore pass
        ' either the internal or the displayed line type name.
        If oDataTable Is Nothing OrElse oDataTable.Rows.Count = 0 Then
            strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
            oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "ConnectionModelPropertiesPhysicalConnectionChanged")
        End If

        Dim oProperties As New HyDrawSystem.Properties
        Dim row As DataRow
        Dim Prop As HyDrawSystem.PropertySpec
        Prop = Nothing
        ' Each row becomes a new PropertySpec that starts hidden and with an empty value.
        ' PropertyDataType is cast straight to EnumDataType. SortKey is turned into text and then
        ' parsed, so a stored 3 gives 3.
        For i As Integer = 0 To oDataTable.Rows.Count - 1
            Prop = New HyDrawSystem.PropertySpec
            row = oDataTable.Rows(i)
            Prop.InternalName = CType(row("InternalName"), String)
            Prop.Name = CType(row("DisplayName"), String)
            Prop.Displayable = CType(row("DisplayProperty"), Boolean)
            Prop.Datatype = CType(row("PropertyDataType"), HyDrawSystem.PropertySpec.EnumDataType)
            Prop.UnitCategory = CType(row("UnitCategory"), Integer)
            Prop.Visible = False
            Prop.SortKey = Integer.Parse(CType(row("SortKey"), String))
            Prop.Value = String.Empty
            oProperties.AddProperty(Prop)
            Prop = Nothing
        Next i

        Return oProperties

    End Function

    ''' <summary>
    ''' Uses the same lookup, fallback and PropertySpec mapping as the model-property method above,
    ''' but reads ConnectionDesignProperty and LinkedPhysicalConnectionDesignProperties.
    ''' </summary>
    Public Function GetConnectionDesignPropertiesForPhysicalConnectionChanged(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType, ByVal LineType As String) As HyDrawSystem.Properties
        Dim strSQL As String
        strSQL = "Select distinct InternalName, DisplayName, PropertyDataType, DisplayProperty, UnitCategory, LinkedPhysicalConnectionDesignProperties.SortKey FROM ConnectionDesignProperty, LinkedPhysicalConnectionDesignProperties " +
                 " WHERE ConnectionDesignProperty.PropertyId = LinkedPhysicalConnectionDesignProperties.PropertyID" + " And LinkedPhysicalConnectionDesignProperties.LineTypeID="
        Dim LineTypeIDStr As String = "(Select LineTypeID From ConnectionLineType where LineTypeInternalName ='" + Replace(LineType, "'", "''") + "')"
        strSQL = strSQL + LineTypeIDStr
        strSQL = strSQL + " order by LinkedPhysicalConnectionDesignProperties.SortKey"
        Dim oDataTable As DataTable = FillUsingAdapterAndReturnDataTable(strSQL, "ConnectionDesignPropertiesPhysicalConnectionChanged")
        If oDataTable Is Nothing OrElse oDataTable.Rows.Count = 0 Then
            strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
            oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "ConnectionDesignPropertiesPhysicalConnectionChanged")
        End If

        Dim oProperties As New HyDrawSystem.Properties
        Dim row As DataRow
        Dim Prop As HyDrawSystem.PropertySpec
        Prop = Nothing
        For i As Integer = 0 To oDataTable.Rows.Count - 1
            Prop = New HyDrawSystem.PropertySpec
            row = oDataTable.Rows(i)
            Prop.InternalName = CType(row("InternalName"), String)
            Prop.Name = CType(row("DisplayName"), String)
            Prop.Displayable = CType(row("DisplayProperty"), Boolean)
            Prop.Datatype = CType(row("PropertyDataType"), HyDrawSystem.PropertySpec.EnumDataType)
            Prop.UnitCategory = CType(row("UnitCategory"), Integer)
            Prop.Visible = False
            Prop.SortKey = Integer.Parse(CType(row("SortKey"), String))
            Prop.Value = String.Empty
            oProperties.AddProperty(Prop)
            Prop = Nothing
        Next i

        Return oProperties

    End Function

    ''' <summary>
    ''' Returns PropertyID, InternalName and DisplayName of the display properties linked to the
    ''' named line type, in no set order. When the internal-name lookup is empty, it runs again
    ''' against the LineType column.
    ''' </summary>
    Public Function GetConnectionDisplayPropertiesPhysicalConnectionChanged(ByVal LineType As String) As DataTable
        Dim oConnectionDisplayPropertyTable As New DataTable
        Dim strSQL As String = "Select distinct ConnectionDisplayProperties.PropertyID, ConnectionDisplayProperties.InternalName, ConnectionDisplayProperties.DisplayName FROM ConnectionDisplayProperties, LinkedPhysicalConnectionDisplayProperties WHERE ConnectionDisplayProperties.PropertyId = LinkedPhysicalConnectionDisplayProperties.PropertyID And LinkedPhysicalConnectionDisplayProperties.LineTypeID="
        Dim strLineTypeIDSQL As String = "(Select LineTypeID From ConnectionLineType where LineTypeInternalName ='" + Replace(LineType, "'", "''") + "')"
        strSQL = strSQL + strLineTypeIDSQL
        oConnectionDisplayPropertyTable = FillUsingAdapterAndReturnDataTable(strSQL, "ConnectionDisplayPropertiesPhysicalConnectionChanged")
        If oConnectionDisplayPropertyTable Is Nothing OrElse oConnectionDisplayPropertyTable.Rows.Count = 0 Then
            strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
            oConnectionDisplayPropertyTable = FillUsingAdapterAndReturnDataTable(strSQL, "ConnectionDisplayPropertiesPhysicalConnectionChanged")
        End If
        Return oConnectionDisplayPropertyTable
    End Function

    ''' <summary>
    ''' The extra join to LinkedConnectionLineWithLineType means rows come back only when connection
    ''' type ConnID is itself linked to LineTypeID. Both integers are placed directly into the text.
    ''' </summary>
    Public Function GetConnectionLinkedDisplayPropertiesPhysicalConnectionChanged(ByVal ConnID As Integer, ByVal LineTypeID As Integer) As DataTable
        Dim strSQL As String = "Select distinct ConnectionDisplayProperties.PropertyID, ConnectionDisplayProperties.InternalName, ConnectionDisplayProperties.DisplayName FROM ConnectionDisplayProperties, LinkedPhysicalConnectionDisplayProperties, LinkedConnectionLineWithLineType WHERE ConnectionDisplayProperties.PropertyId = LinkedPhysicalConnectionDisplayProperties.PropertyID And LinkedPhysicalConnectionDisplayProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID And LinkedConnectionLineWithLineType.ConnectionTypeID=" & ConnID & " And LinkedConnectionLineWithLineType.LineTypeID=" & LineTypeID & ""
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponetDisplayProperties")
    End Function

    ''' <summary>
    ''' Returns every column and every row of ConnectionLineType, with no filter.
    ''' </summary>
    Public Function GetLineTypes() As DataTable
        Dim strSQl As String = "Select * From ConnectionLineType"
        Return FillUsingAdapterAndReturnDataTable(strSQl, "ConnectionLineTypes")
    End Function

    ''' <summary>
    ''' Removes one model-property link. The Not In subquery keeps the row for Material, NominalSize
    ''' and RatedPressure, so for those three the command still runs but deletes nothing.
    ''' </summary>
    Public Function DeleteConnectionModelPropertylink(ByVal LineTypeID As Integer, ByVal propertyID As Integer) As Boolean
        'Material,NominalSize and RatedPressure mapped to LineAssembly must be non-editable, so these properties(Material,NominalSize and Ratedpressure) are kept mapped to the LineAssembly.
        'Note: However, I'm not sure whether linking of these properties to LineAssembly at this stage is the right fix.
        Dim strSQL As String = "DELETE FROM LinkedPhysicalConnectionModelProperties WHERE LineTypeID =" & LineTypeID & " And PropertyID =" & propertyID & " And PropertyID Not In (Select ConnectionProperty.PropertyID from ConnectionProperty where ConnectionProperty.InternalName In ('Material','NominalSize','RatedPressure'))"
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    'All the properties defined for the Line Type are transferred to LineAssembly for Hose plug-in.
    Public Function DeleteConnectionModelPropertylinkHose(ByVal LineTypeID As Integer, ByVal propertyID As Integer) As Boolean
        ' Only NominalSize and RatedPressure are protected here, so for a hose line type a
        ' Material link can be removed, unlike with the method above.
        Dim strSQL As String = "DELETE FROM LinkedPhysicalConnectionModelProperties WHERE LineTypeID =" & LineTypeID & " And PropertyID =" & propertyID & " And PropertyID Not In (Select ConnectionProperty.PropertyID from ConnectionProperty where ConnectionProperty.InternalName In ('NominalSize','RatedPressure'))"
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    ''' <summary>
    ''' Counts the matching link rows. Any count above zero, duplicates included, gives True.
    ''' </summary>
    Public Function IsModelPropertyLinkedToLineType(ByVal LineTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim strSQL As String = "Select Count(*) From LinkedPhysicalConnectionModelProperties Where LineTypeID = " & LineTypeID & " and propertyID = " & propertyID
        Dim retCount As Integer = GetIntegerValueUsingCommandExecuteScalar(strSQL)
        If retCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Inserts the link with its sort key without checking for an existing row.
    ''' IsModelPropertyLinkedToLineType is the check a caller can make first, because nothing here
    ''' stops a duplicate.
    ''' </summary>
    Public Function LinkModelPropertyToLineType(ByVal LineTypeID As Integer, ByVal propertyID As Integer, ByVal oSortKey As Integer) As Boolean
        Dim strSQL As String = "Insert Into LinkedPhysicalConnectionModelProperties(LineTypeID,PropertyID,SortKey) Values(" & LineTypeID & "," & propertyID & "," & oSortKey & ")"
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

#Region "PhysicalConnectionDesignProperties"
    ''' <summary>
    ''' Unlike DeleteConnectionModelPropertylink, this delete protects no property, so any linked
    ''' design property can be removed.
    ''' </summary>
    Public Function DeleteConnectionTypeDesignPropertylink(ByVal LineTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim strSQL As String = "Delete From LinkedPhysicalConnectionDesignProperties Where LineTypeID = " & LineTypeID & " and PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    ''' <summary>
    ''' Applies the same count test as IsModelPropertyLinkedToLineType, but to the design link
    ''' table.
    ''' </summary>
    Public Function IsDesignPropertyLinkedToLineType(ByVal LineTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim SQL As String = "Select Count(*) From LinkedPhysicalConnectionDesignProperties Where LineTypeID = " & LineTypeID & " and propertyID = " & propertyID
        Dim retCount As Integer = GetIntegerValueUsingCommandExecuteScalar(SQL)
        If retCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Inserts without checking, the same way LinkModelPropertyToLineType does.
    ''' </summary>
    Public Function LinkDesignPropertyToLineType(ByVal LineTypeID As Integer, ByVal propertyID As Integer, ByVal oSortKey As Integer) As Boolean
        Dim strSQL As String = "Insert Into LinkedPhysicalConnectionDesignProperties(LineTypeID,PropertyID,SortKey) Values(" & LineTypeID & "," & propertyID & "," & oSortKey & ")"
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

#End Region

    ''' <summary>
    ''' Removes one display-property link. No property is protected from removal.
    ''' </summary>
    Public Function DeleteConnectionDisplayPropertylink(ByVal LineTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim strSQL As String = "Delete From LinkedPhysicalConnectionDisplayProperties Where LineTypeID = " & LineTypeID & " and PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    Public Function IsDisplayPropertyLinkedToLineType(ByVal LineTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim strSQL As String = "Select Count(*) From LinkedPhysicalConnectionDisplayProperties Where LineTypeID = " & LineTypeID & " and propertyID = " & propertyID
        Dim retCount As Integer = GetIntegerValueUsingCommandExecuteScalar(strSQL)
        If retCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Display links store an isVisible flag instead of a sort key. The Boolean goes through
    ''' GetBooleanValue before it is joined into the text.
    ''' </summary>
    Public Function LinkDisplayPropertyToLineType(ByVal LineTypeID As Integer, ByVal propertyID As Integer, ByVal isVisible As Boolean) As Boolean
        Dim strSQL As String = "Insert Into LinkedPhysicalConnectionDisplayProperties(LineTypeID,PropertyID,isVisible) Values(" & LineTypeID & "," & propertyID & "," & GetBooleanValue(isVisible) & ")"
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    ''' <summary>
    ''' Deletes every line-type link of the connection type in one command. Used with
    ''' InsertIntoLinkedConnectionLineWithLineType, this lets a caller replace the whole set of
    ''' links.
    ''' </summary>
    Public Function DeleteFromLinkedConnectionLineWithLineType(ByVal ConnectionTypeID As Integer)
        Dim strSQL As String = "Delete from LinkedConnectionLineWithLineType where ConnectionTypeID=" & ConnectionTypeID & ""
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    ''' <summary>
    ''' Adds one link between a connection type and a line type, without checking for an existing
    ''' one.
    ''' </summary>
    Public Function InsertIntoLinkedConnectionLineWithLineType(ByVal ConnectionTypeID As Integer, ByVal LineTypeID As Integer)
        Dim strSQL As String = "Insert into LinkedConnectionLineWithLineType(ConnectionTypeID,LineTypeID) Values(" & ConnectionTypeID & "," & LineTypeID & ")"
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    ''' <summary>
    ''' Returns only the LineTypeId column of the links held by the connection type.
    ''' </summary>
    Public Function GetLineTypesIDFromLinkedConnectionLineWithLineType(ByVal ConnectionTypeID As Integer) As DataTable
        Dim strSQL As String = "Select LineTypeId from LinkedConnectionLineWithLineType where ConnectionTypeID=" & ConnectionTypeID & ""
        Return FillUsingAdapterAndReturnDataTable(strSQL, "LineTypesID")
    End Function

    ''' <summary>
    ''' The ConnectionType column holds the display name returned for the row whose InternalName
    ''' matches. The name is quoted by AddQuotes.
    ''' </summary>
    Public Function GetConnectionDisplayName(ByVal InternalName As String) As String
        Dim displayName As String
        Dim sql As String = "Select ConnectionType From ConnectionType Where InternalName = " & AddQuotes(InternalName)
        displayName = GetStringValueUsingCommandExecuteScalar(sql)
        Return displayName
    End Function

    ''' <summary>
    ''' ConnTypeID is a String but goes into the text without quotes, so it must hold digits such as
    ''' "12". GetBooleanValueUsingCommandExecuteScalar turns the count into the result.
    ''' </summary>
    Public Function IsConnTypeLinkedToPhysicalConnectionType(ByVal ConnTypeID As String, ByVal LineTypeID As Integer)
        Dim sql As String = "Select Count(*) from LinkedConnectionLineWithLineType where ConnectionTypeID=" & ConnTypeID & " and LineTypeID=" & LineTypeID & ""
        Return GetBooleanValueUsingCommandExecuteScalar(sql)

    End Function

    ''' <summary>
    ''' Returns LineID, Material, RatedPressure and NominalSize for the catalogue rows of one line
    ''' type, lowest RatedPressure first. A Material that is empty or only spaces drops the material
    ''' filter; any other value keeps only that material's rows.
    ''' </summary>
    Public Function GetPipesOrTubes(ByVal LineType As String, ByVal Material As String) As DataTable
        Dim oDataTable As New DataTable
        Dim strSQL As String = "Select LineID,Material,RatedPressure,NominalSize From PipesNTubes,PipeNTubeMaterial"
        strSQL = strSQL + " where  PipesNTubes.MaterialID = PipeNTubeMaterial.MaterialID"
        strSQL = strSQL + " And  PipesNTubes.LineTypeID =(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" & AddQuotes(LineType) & ")"
        If Not Material.Trim = "" Then
            strSQL = strSQL + " And  PipesNTubes.MaterialID = (Select MaterialID From PipeNTubeMaterial where Material =" & AddQuotes(Material) & ")"
        End If
        strSQL = strSQL + " order by RatedPressure"
        oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
        If oDataTable Is Nothing OrElse oDataTable.Rows.Count = 0 Then
            strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
            oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
        End If
        Return oDataTable
    End Function

    ''' <summary>
    ''' For an OLE DB connection, the "Tables" schema collection takes its restrictions in the order
    ''' catalog, schema, table name, table type. Only slot 2 is set here. The other slots stay
    ''' Nothing and match anything, so a table of any type with that name counts.
    ''' </summary>
    Public Function CheckIfTableExists(ByVal TableName As String) As Boolean

        Dim strArr(3) As String
        strArr(2) = TableName
        Dim dt As DataTable = oConn.GetSchema("Tables", strArr)
        If dt.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Updates the ConnectionType row whose InternalName matches and deletes nothing. It rewrites
    ''' the display name, color, line pattern, line weight, layer and application ID. LineWeight
    ''' goes in as a quoted literal made from the Double's string form in the current culture.
    ''' ApplicationID defaults to 1.
    ''' </summary>
    Public Function DeleteConnectionLine(ByVal internalName As String, ByVal ConnectionName As String, ByVal colorStr As String, ByVal lineType As String, ByVal LineWeight As Double, ByVal LineLayer As String, Optional ByVal ApplicationID As Integer = 1)

        Dim strSqlCommand As String = "Update ConnectionType Set ConnectionType = " & AddQuotes(ConnectionName) & ", Color = " & AddQuotes(colorStr) & " , LinePattern = " & AddQuotes(lineType) & " , LineWeight = '" & LineWeight & "' , Layer = " & AddQuotes(LineLayer) & " , ApplicationID = " & ApplicationID & " Where InternalName = " & AddQuotes(internalName)
        Return TransactedCommandExicuteNonQuery(strSqlCommand)

    End Function

    ''' <summary>
    ''' Changes only the SortKey of one existing model link. When no row matches, nothing is
    ''' updated.
    ''' </summary>
    Public Function UpdateModelPropertySortKey(ByVal LineTypeID As Integer, ByVal PropertyID As Integer, ByVal sortKey As Integer) As Boolean
        Dim strSQL As String
        Dim oTrans As OleDbTransaction = Nothing
        strSQL = "Update LinkedPhysicalConnectionModelProperties Set SortKey=" & sortKey & " Where LineTypeID =" & LineTypeID & " and PropertyID = " & PropertyID
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    ''' <summary>
    ''' The design-link version of UpdateModelPropertySortKey.
    ''' </summary>
    Public Function UpdateDesignPropertySortKey(ByVal LineTypeID As Integer, ByVal PropertyID As Integer, ByVal sortKey As Integer) As Boolean
        Dim strSQL As String
        Dim oTrans As OleDbTransaction = Nothing
        strSQL = "Update LinkedPhysicalConnectionDesignProperties Set SortKey=" & sortKey & " Where LineTypeID =" & LineTypeID & " and PropertyID = " & PropertyID
        Return TransactedCommandExicuteNonQuery(strSQL)
    End Function

    ''' <summary>
    ''' Looks up by the LineType column, the same column the query fallbacks switch to, and returns
    ''' LineTypeInternalName.
    ''' </summary>
    Public Function GetLineTypeInternalName(ByVal LineType As String) As String
        Dim strSQL As String = "Select LineTypeInternalName from ConnectionLineType where LineType='" & Replace(LineType, "'", "''") & "'"
        Return GetStringValueUsingCommandExecuteScalar(strSQL)
    End Function

    ''' <summary>
    ''' The scalar comes back as a string and CType converts it to an Integer, so "7" becomes 7.
    ''' </summary>
    Public Function GetLineTypeIDByInternalName(ByVal LineTypeInternalName As String) As Integer
        Dim strSQL As String = "Select LineTypeID from ConnectionLineType where LineTypeInternalName='" & Replace(LineTypeInternalName, "'", "''") & "'"
        Return CType(GetStringValueUsingCommandExecuteScalar(strSQL), Integer)
    End Function

    ''' <summary>
    ''' The statements use SQL Server's sys.objects and sys.schemas views. Each one drops the named
    ''' check constraint (type C) from ConnectionDisplayPropertyInfo only when those views list it
    ''' in schema dbo. The IF EXISTS guard lets the method run again after the constraints are gone.
    ''' Neither result is checked.
    ''' </summary>
    Public Sub RemoveZeroLengthConstraints()
        Dim strSQL As String = "If EXISTS(SELECT * FROM sys.objects so JOIN sys.schemas sc ON so.schema_id = sc.schema_id WHERE so.name = N'SSMA_CC$ConnectionDisplayPropertyInfo$Prefix$disallow_zero_length' AND sc.name = N'dbo' AND type in (N'C'))"
        strSQL = strSQL + "ALTER TABLE ConnectionDisplayPropertyInfo DROP CONSTRAINT [SSMA_CC$ConnectionDisplayPropertyInfo$Prefix$disallow_zero_length]"
        TransactedCommandExicuteNonQuery(strSQL)
        strSQL = "If EXISTS(SELECT * FROM sys.objects so JOIN sys.schemas sc ON so.schema_id = sc.schema_id WHERE so.name = N'SSMA_CC$ConnectionDisplayPropertyInfo$Suffix$disallow_zero_length' AND sc.name = N'dbo' AND type in (N'C'))"
        strSQL = strSQL + "ALTER TABLE ConnectionDisplayPropertyInfo DROP CONSTRAINT [SSMA_CC$ConnectionDisplayPropertyInfo$Suffix$disallow_zero_length]"
        TransactedCommandExicuteNonQuery(strSQL)
    End Sub

    ''' <summary>
    ''' Builds a query for InternalName, UnitCategory and DisplayName of the named properties. One
    ''' name gives an equality test. More names give an IN list in which the first entry is always
    ''' kept and later Nothing or blank entries are skipped, so {"A", "", "B"} gives IN ('A','B').
    ''' With UseSQLLibrary, each literal gets the N prefix, which marks it as Unicode in SQL Server.
    ''' </summary>
    Public Function GetPropertyUnitCategoryIDFromInternalName(ByVal InternalName As String()) As DataTable

        Dim strSQL As String = "Select InternalName,UnitCategory,DisplayName From ConnectionProperty where"
        If InternalName.Length = 1 Then
            If Not InternalName(0).Trim = String.Empty Then
                If UseSQLLibrary Then
                    strSQL = strSQL + " InternalName = N'" & Replace(InternalName(0), "'", "''") & "'"
                Else
                    strSQL = strSQL + " InternalName='" & Replace(InternalName(0), "'", "''") & "'"
                End If
            End If
        ElseIf InternalName.Length > 1 Then
            If UseSQLLibrary Then
                strSQL = strSQL + " InternalName IN (N'" & Replace(InternalName(0), "'", "''") & "'"
            Else
                strSQL = strSQL + " InternalName IN ('" & Replace(InternalName(0), "'", "''") & "'"
            End If
            For i As Integer = 1 To InternalName.Length - 1
                If Not InternalName(i) Is Nothing Then
                    If Not InternalName(i).Trim = String.Empty Then
                        If UseSQLLibrary Then
                            strSQL = strSQL + ",N'" & Replace(InternalName(i), "'", "''") & "'"
                        Else
                            strSQL = strSQL + ",'" & Replace(InternalName(i), "'", "''") & "'"
                        End If
                    End If
                End If
            Next
            strSQL = strSQL + ")"
        End If
        ' An empty array or a single blank name leaves the text ending in "where". Adding 1=0
        ' keeps the SQL valid and returns no rows.
        If strSQL.EndsWith("where") Then strSQL += " 1=0"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Unitcategory")
    End Function

    ''' <summary>
    ''' A line type of exactly "Hose" goes to GetHosesWithoutID. Any other line type gets Material,
    ''' RatedPressure and NominalSize without LineID, filtered and ordered as in GetPipesOrTubes.
    ''' </summary>
    Public Function GetPipesOrTubesWithoutID(ByVal LineType As String, ByVal Material As String) As DataTable

        Dim oDataTable As New DataTable

        If LineType = "Hose" Then
            Return GetHosesWithoutID(LineType)
        Else
            Dim strSQL As String = "Select Material,RatedPressure,NominalSize From PipesNTubes,PipeNTubeMaterial"
            strSQL = strSQL + " where  PipesNTubes.MaterialID = PipeNTubeMaterial.MaterialID"
            strSQL = strSQL + " And  PipesNTubes.LineTypeID =(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" & AddQuotes(LineType) & ")"
            If Not Material.Trim = "" Then
                strSQL = strSQL + " And  PipesNTubes.MaterialID = (Select MaterialID From PipeNTubeMaterial where Material =" & AddQuotes(Material) & ")"
            End If
            strSQL = strSQL + " order by RatedPressure"
            oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
            If oDataTable Is Nothing OrElse oDataTable.Rows.Count = 0 Then
                strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
                oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
            End If
            Return oDataTable
        End If

    End Function

    ''' <summary>
    ''' Hoses are read without the material join, so only RatedPressure and NominalSize come back,
    ''' lowest pressure first. The line type literal gets the N prefix under UseSQLLibrary.
    ''' </summary>
    Public Function GetHosesWithoutID(ByVal LineType As String) As DataTable
        Dim oDataTable As New DataTable
        Dim strSql As String
        Dim strSQL1 As String = "Select RatedPressure,NominalSize From PipesNTubes"
        Dim LineTypeStr As String = AddQuotes(LineType)
        If UseSQLLibrary Then LineTypeStr = "N" + LineTypeStr
        Dim strSQL2 As String = " where PipesNTubes.LineTypeID =(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" + LineTypeStr + ")"
        strSQL2 = strSQL2 + " order by RatedPressure"
        strSql = strSQL1 + strSQL2
        oDataTable = FillUsingAdapterAndReturnDataTable(strSql, "PipesNTubes")
        If oDataTable Is Nothing OrElse oDataTable.Rows.Count = 0 Then
            strSql = strSql.Replace("LineTypeInternalName", "LineType")
            oDataTable = FillUsingAdapterAndReturnDataTable(strSql, "PipesNTubes")
        End If
        Return oDataTable
    End Function

    ''' <summary>
    ''' GetPipesOrTubes sends 15 or fewer properties here. Each property whose table exists adds one
    ''' column and one left join on LineID. Each join puts an opening parenthesis after From and a
    ''' closing one after its On clause. For Weight this gives From ((PipesNTubes inner join
    ''' PipeNTubeMaterial on ...) left Join TableNameWeight On PipesNTubes.LineID =
    ''' TableNameWeight.LineID). A property whose table is missing is skipped and raises no error.
    ''' </summary>
    Public Function GetPipesOrTubesForLessProps(ByVal LineType As String, ByVal Material As String, ByVal oProperties() As String) As DataTable

        Dim oDataTable As New DataTable
        Dim strSQL As String
        Dim strSQL1 As String = "Select PipesNTubes.LineID,PipeNTubeMaterial.Material as Material,PipesNTubes.RatedPressure as RatedPressure,PipesNTubes.NominalSize as NominalSize"
        Dim strSQL2 As String = " From "
        Dim strSQL3 As String = "(PipesNTubes inner join  PipeNTubeMaterial on PipesNTubes.MaterialID = PipeNTubeMaterial.MaterialID)"
        Dim tableName As String

        ' The first property is joined even when it is RatedPressure or NominalSize. Later
        ' properties with those names are skipped, since both columns are already selected from
        ' PipesNTubes.
        If oProperties.Length = 1 Then
            tableName = "TableName" & oProperties(0)
            If CheckIfTableExists(tableName) Then
                strSQL1 = strSQL1 + "," & tableName & "." & oProperties(0)
                strSQL2 = strSQL2 & "("
                strSQL3 = strSQL3 & " left Join " & tableName & " On PipesNTubes.LineID = " & tableName & ".LineID)"
            End If
        Else
            Dim tableName1 As String = "TableName" & oProperties(0)
            If CheckIfTableExists(tableName1) Then
                strSQL1 = strSQL1 + "," & tableName1 & "." & oProperties(0)
                strSQL2 = strSQL2 & "("
                strSQL3 = strSQL3 & " left Join " & tableName1 & " On PipesNTubes.LineID = " & tableName1 & ".LineID)"
            End If
            For i As Integer = 1 To oProperties.Length - 1
                If oProperties(i) <> "RatedPressure" And oProperties(i) <> "NominalSize" Then
                    Dim tableName2 As String = "TableName" & oProperties(i)
                    If CheckIfTableExists(tableName2) Then
                        strSQL1 = strSQL1 + "," & tableName2 & "." & oProperties(i)
                        strSQL2 = strSQL2 & "("
                        strSQL3 = strSQL3 & " left Join " & tableName2 & " On PipesNTubes.LineID = " & tableName2 & ".LineID)"
                    End If
                End If
            Next
        End If

        Dim LineTypeStr As String = AddQuotes(LineType)
        Dim MaterialStr As String = ""

        ' A blank Material leaves MaterialStr empty, which drops the material condition below.
        ' Under UseSQLLibrary, both literals get the N prefix.
        If Not Material.Trim = "" Then
            MaterialStr = AddQuotes(Material)
            If UseSQLLibrary Then MaterialStr = "N" & MaterialStr
        End If

        If UseSQLLibrary Then LineTypeStr = "N" + LineTypeStr

        Dim strSQL4 As String
        strSQL4 = " where  PipesNTubes.MaterialID = PipeNTubeMaterial.MaterialID"
        strSQL4 = strSQL4 & " And  PipesNTubes.LineTypeID =(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" & LineTypeStr & ")"

        If Not MaterialStr.Trim = "" Then
            strSQL4 = strSQL4 & " And  PipesNTubes.MaterialID = (Select MaterialID From PipeNTubeMaterial where Material =" & MaterialStr & ")"
        End If
        strSQL4 = strSQL4 & " order by PipesNTubes.RatedPressure"

        strSQL = strSQL1 + strSQL2 + strSQL3 + strSQL4

        oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
        If oDataTable Is Nothing OrElse oDataTable.Rows.Count = 0 Then
            strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
            oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
        End If
        Return oDataTable

    End Function

    ''' <summary>
    ''' Sends "Hose" to GetHoses and 15 or fewer properties to GetPipesOrTubesForLessProps. Only
    ''' above 15 does it build the grouped form. There the property joins are split into derived
    ''' tables Table1, Table2 and so on, each written as (( SELECT * From ...) As TableN), and the
    ''' tables are joined to each other on PipesNTubes.LineID.
    ''' </summary>
    Public Function GetPipesOrTubes(ByVal LineType As String, ByVal Material As String, ByVal oProperties() As String) As DataTable
        Dim strSQL As String

        Dim strSubQuery As String = "Table1"
        Dim strQueryHead As String
        Dim strSubQueryPrefix As String

        If LineType = "Hose" Then
            Return GetHoses(LineType, oProperties)
        End If

        If oProperties.Length > 15 Then
            strSubQueryPrefix = strSubQuery + "."
        Else
            Return GetPipesOrTubesForLessProps(LineType, Material, oProperties)
        End If

        Dim oDataTable As New DataTable
        ' The base columns and the where clause are qualified with the first group, as in
        ' Table1.PipesNTubes.LineID as LineID.
        strQueryHead = "Select " + strSubQueryPrefix + "PipesNTubes.LineID as LineID, " + strSubQueryPrefix + "PipeNTubeMaterial.Material as Material, " + strSubQueryPrefix + "PipesNTubes.RatedPressure as RatedPressure, " + strSubQueryPrefix + "PipesNTubes.NominalSize as NominalSize"

        Dim strFromSubQuery As String = "PipesNTubes inner join  PipeNTubeMaterial on PipesNTubes.MaterialID = PipeNTubeMaterial.MaterialID)"
        Dim strFromClause As String
        Dim oStrSQL As String
        Dim tableName1 As String

        If oProperties.Length = 1 Then
            tableName1 = "TableName" & oProperties(0)
            If CheckIfTableExists(tableName1) Then
                strQueryHead = ", " & tableName1 & "." & oProperties(0)
                oStrSQL = oStrSQL & "("
                strFromClause = strFromSubQuery & " left Join " & tableName1 & " On PipesNTubes.LineID = " & tableName1 & ".LineID)"
            End If
        Else
            ' Each group starts as " (( SELECT * From " and gains one more "(" for each property
            ' join. It is closed by the ")" ending strFromSubQuery, the ")" after each join and
            ' the final " As TableN)", so its parentheses balance.
            oStrSQL = " (( SELECT * From "
            Dim PreviousTableName As String = strSubQuery
            Dim strFromSubQuery1 As String = strFromSubQuery

            For i As Integer = 0 To oProperties.Length - 1
                If i = 0 Then
                    Dim tableName2 As String = "TableName" & oProperties(0)
                    If CheckIfTableExists(tableName2) Then
                        ' Each property column is qualified with the group it falls in, such as
                        ' Table2.TableNameWeight.Weight. As in the smaller query, only the first
                        ' property is joined even when it is named RatedPressure or NominalSize.
                        strQueryHead = strQueryHead + ", " & strSubQuery & "." & tableName2 & "." & oProperties(0)
                        oStrSQL = oStrSQL & "("
                        strFromSubQuery1 = strFromSubQuery1 & " left Join " & tableName2 & " On PipesNTubes.LineID = " & tableName2 & ".LineID)"
                    End If
                Else
                    If oProperties(i) <> "RatedPressure" And oProperties(i) <> "NominalSize" Then
                        Dim tableName2 As String = "TableName" & oProperties(i)
                        If CheckIfTableExists("TableName" & oProperties(i)) Then
                            strQueryHead = strQueryHead + ", " & strSubQuery & "." & tableName2 & "." & oProperties(i)
                            oStrSQL = oStrSQL & "("
                            strFromSubQuery1 = strFromSubQuery1 & " left Join " & tableName2 & " On PipesNTubes.LineID = " & tableName2 & ".LineID)"
                        End If
                    End If
                End If
                ' And binds tighter than Or, so a group closes at each positive multiple of 15 and
                ' at the last index. With 20 properties, Table1 takes indices 0 to 15 and Table2
                ' takes 16 to 19.
                If i > 0 And (i Mod 15 = 0) Or i = oProperties.Length - 1 Then
                    strFromClause = strFromClause & oStrSQL & strFromSubQuery1 & " As " & strSubQuery & ")"
                    If oProperties.Length > 15 Then
                        ' For each group after the first, a "(" is stacked in strSQL and an On
                        ' clause is added that matches the previous group's LineID, such as " On
                        ' Table1.PipesNTubes.LineID = Table2.PipesNTubes.LineID) ". At i = 15 the
                        ' test fails, because Table1 has no group before it.
                        If (((Math.Floor(i) / 15) > 1) Or i = oProperties.Length - 1) And PreviousTableName <> strSubQuery Then
                            strSQL = strSQL + "("
                            strFromClause = strFromClause + " On " & PreviousTableName & ".PipesNTubes.LineID = " & strSubQuery + ".PipesNTubes.LineID) "
                        End If
                        If Not i = oProperties.Length - 1 Then
                            strFromClause = strFromClause + " left Join "
                            Dim rn As String
                            ' rn takes the next group number from i: 2 at i = 15 and 3 at i = 30.
                            ' The next group is therefore named Table2, then Table3, and oStrSQL
                            ' and strFromSubQuery1 are reset so that group starts empty.
                            rn = If(Math.Floor(i / 15) > 0, Math.Floor(i / 15) + 1, rn)
                            PreviousTableName = strSubQuery

                            strSubQuery = "Table" + rn
                            oStrSQL = " (( SELECT * From "
                            strFromSubQuery1 = strFromSubQuery
                        End If
                    End If

                End If
            Next
        End If

        ' The parentheses stacked in strSQL go in front of the whole chain, so each " On ... ) "
        ' closes one of them.
        strFromClause = strSQL + strFromClause

        Dim LineTypeStr As String = AddQuotes(LineType)
        Dim MaterialStr As String = ""

        If Not Material.Trim = "" Then
            MaterialStr = AddQuotes(Material)
            If UseSQLLibrary Then MaterialStr = "N" & MaterialStr
        End If

        If UseSQLLibrary Then LineTypeStr = "N" + LineTypeStr

        Dim strSQLWhereClause As String
        strSQLWhereClause = " where " + strSubQueryPrefix + "PipesNTubes.MaterialID = " + strSubQueryPrefix + "PipeNTubeMaterial.MaterialID"
        ' The line type filter and the RatedPressure ordering refer to Table1's columns. The
        ' empty-result fallback below swaps LineTypeInternalName for LineType in the whole text,
        ' as in the other catalogue queries.
        strSQLWhereClause = strSQLWhereClause + " And " + strSubQueryPrefix + "PipesNTubes.LineTypeID =(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" + LineTypeStr + ")"

        If Not MaterialStr.Trim = "" Then
            strSQLWhereClause = strSQLWhereClause + " And " + strSubQueryPrefix + "PipesNTubes.MaterialID = (Select MaterialID From PipeNTubeMaterial where Material =" + MaterialStr + ")"
        End If
        strSQLWhereClause = strSQLWhereClause + " order by " + strSubQueryPrefix + "PipesNTubes.RatedPressure"

        strSQL = strQueryHead + " From " + strFromClause + strSQLWhereClause
        oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
        If oDataTable Is Nothing OrElse oDataTable.Rows.Count = 0 Then
            strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
            oDataTable = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
        End If
        Return oDataTable

    End Function

End Class
