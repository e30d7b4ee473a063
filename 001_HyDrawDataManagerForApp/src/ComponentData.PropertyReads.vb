' Builds SQL text for component types, manufacturers, model and design properties, and document
' records, and runs most of it through FillUsingAdapterAndReturnDataTable to get back a DataTable
' named for the query. Values are written straight into the SQL: numbers are concatenated, strings
' are quote-doubled or passed through AddQuotes, and flags go through GetBooleanValue so the
' literal matches the database's boolean form. GetCommonProperties and the long-list branch of
' GetComponentDesignProperties filter rows in memory to keep only properties shared by several
' component types. They also run extra commands on the class's open connection oConn.
' GetComponentsLength picks INFORMATION_SCHEMA or the OLE DB schema API depending on the shared
' utility object's UseSQLLibrary setting.
Imports System.Data.OleDb

Partial Public Class ComponentData
    Implements IDisposable


    Public Function GetComponentTypeNames(ByVal ComponentTypeID As DataTable, ByVal ApplicationID As Integer) As DataTable
        ' Turns the ComponentTypeID column of the passed rows into an IN list scoped to one
        ' application; for example, rows 3, 7 and 9 give "IN (3,7,9)". The table must hold at
        ' least one row, because Rows(0) is read before the count is checked.
        Dim strSQL As String = "Select ComponentType From ComponentTypes Where " & "ApplicationID = " & ApplicationID & " and " & "ComponentTypeID IN  (" & ComponentTypeID.Rows(0)("ComponentTypeID")
        If ComponentTypeID.Rows.Count > 1 Then

            ' Starts at 1 because row 0 already opened the list; each further id is added after a
            ' comma.
            For i = 1 To ComponentTypeID.Rows.Count - 1
                strSQL = strSQL & "," & ComponentTypeID.Rows(i)("ComponentTypeID")
            Next
        End If
        strSQL = strSQL & ")"
        strSQL = strSQL & " order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponentTypes")
    End Function
    Public Function GetComponentTypeNames(ByVal ComponentTypeID As DataTable) As DataTable
        ' Works the same way as the application-scoped overload but has no ApplicationID filter,
        ' and it also returns ComponentTypeID so callers can match names back to ids.
        Dim strSQL As String = "Select  ComponentType,ComponentTypeID From ComponentTypes Where " & " ComponentTypeID IN  (" & ComponentTypeID.Rows(0)("ComponentTypeID")
        If ComponentTypeID.Rows.Count > 1 Then

            For i = 1 To ComponentTypeID.Rows.Count - 1
                strSQL = strSQL & "," & ComponentTypeID.Rows(i)("ComponentTypeID")
            Next
        End If
        strSQL = strSQL & ")"
        strSQL = strSQL & " order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponentTypes")
    End Function
    Friend Function SearchComponentTypes(ByVal applicationID As Integer, ByVal Name As String, ByVal IsSubSystem As Boolean) As DataTable
        Dim strSQL As String = "Select ComponentTypeID,ComponentType,HasSymbol From ComponentTypes Where ApplicationID = " & applicationID & " and IsSubSystems=" & GetBooleanValue(IsSubSystem)
        ' A blank or all-space name adds no filter, so every type of that application and
        ' subsystem kind is listed.
        If Name.Trim <> String.Empty Then
            ' Doubles single quotes so a name such as A'B stays inside the literal as A''B; the
            ' trailing % makes this a prefix match.
            strSQL = strSQL & " and ComponentType Like '" & Replace(Name, "'", "''") & "%'"
        End If
        strSQL = strSQL & " order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponentType")
    End Function
    Public Function GetDesignProperty(ByVal componentType As String) As DataTable
        Dim strSQL As String = "Select InternalName, Displayname, Sortkey"
        strSQL &= " From Properties, ComponentProperties, ComponentTypes"
        ' Joins the type name to its linked entries in the Properties table and keeps only those
        ' flagged as design properties, giving internal name, display name and sort key.
        strSQL &= " Where Properties.PropertyID =  ComponentProperties.PropertyID and ComponentProperties.ComponentTypeID =ComponentTypes.ComponentTypeID and  DesignProperty = " & GetBooleanValue(True) & " and ComponentTypes.ComponentType = " & AddQuotes(componentType)
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DesignProperty")
    End Function
    Public Function GetLinkedComponentTypeIDsForModelProperty(ByVal PropertyID As Integer) As DataTable
        ' Returns every component type that links this property in the model-property link table;
        ' the next method does the same against the design-property link table.
        Dim strSQL As String = "Select ComponentTypeID From ComponentProperties Where PropertyID = " & PropertyID
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponentTypeID")
    End Function
    Public Function GetLinkedComponentTypeIDsForDesignProperty(ByVal PropertyID As Integer) As DataTable
        Dim strSQL As String = "Select ComponentTypeID From ComponentDesignProperties Where PropertyID = " & PropertyID
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponentTypeID")
    End Function
    Public Function GetComponentTypesWithSymbol(ByVal applicationID As Integer, ByVal IsSubSystem As Boolean) As DataTable
        ' HasSymbol <> 0 accepts any nonzero stored value, whichever form the database uses for
        ' true.
        Dim strSQL As String = "Select ComponentTypeID,ComponentType,HasSymbol From ComponentTypes Where " & "HasSymbol <> 0 " & " and IsSubsystems = " & GetBooleanValue(IsSubSystem) & " and ApplicationID = " & applicationID & " order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponentType")
    End Function
    Public Function GetComponentTypesWithComponentData() As DataTable
        ' DISTINCT collapses the many components of one type into a single row, so a type is
        ' listed only if it has at least one component and a symbol.
        Dim strSQL As String = "Select distinct Components.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes,Components"
        strSQL = strSQL & " Where ComponentTypes.ComponentTypeID = Components.ComponentTypeID and ComponentTypes.HasSymbol <> 0" & " order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Manufacturer")
    End Function
    Public Function GetComponentTypeAcce(ByVal appID As Integer) As DataTable
        ' Returns the types of an application whose HasSymbol is false, the opposite set to
        ' GetComponentTypesWithSymbol.
        Dim strSQL As String = "Select ComponentTypeID,ComponentType,HasSymbol From ComponentTypes Where " & "ApplicationId = " & appID & " and " & "HasSymbol = " & GetBooleanValue(False) & " order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ComponentType")
    End Function


    Public Function GetManufacturers() As DataTable
        Dim strSQL As String = "Select ManufacturerID,Manufacturer From Manufacturer order by Manufacturer"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Manufacturer")
    End Function
    Public Function GetManufacturersbyCompType(ByVal componentType As String) As DataTable
        ' Lists manufacturers through their components of the named type, with one row per
        ' matching component and no DISTINCT.
        Dim strSQL As String = "Select Manufacturer from Manufacturer,ComponentTypes,Components"
        strSQL &= " Where ComponentTypes.ComponentTypeId = Components.ComponentTypeId and Manufacturer.ManufacturerId = Components.ManufacturerId and ComponentTypes.ComponentType = " & AddQuotes(componentType) & "order by Manufacturer"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Manufacturer")
    End Function
    Public Function GetManufacturersWithComponentData() As DataTable
        ' Only manufacturers that own at least one component appear, each once because of
        ' DISTINCT.
        Dim strSQL As String = "Select distinct Components.ManufacturerID, Manufacturer.Manufacturer from Manufacturer,Components"
        strSQL = strSQL & " Where Manufacturer.ManufacturerId = Components.ManufacturerId" & " order by Manufacturer"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Manufacturer")
    End Function


    ''' <summary>
    ''' Chooses which table supplies the selectable values of one property, based on its Properties
    ''' row, and returns them as a one-column table named after the field. If no attributes are
    ''' passed they are fetched by internal name; when none exist the function returns Nothing.
    ''' </summary>
    Public Function GetModelPropertyValues(ByVal PropInternalName As String, Optional ByVal oProperties As DataTable = Nothing) As DataTable

        ' A fixed culture keeps the upper-casing of the property name independent of the user's
        ' regional settings.
        Dim ocolInfoC As New System.Globalization.CultureInfo("en-US")
        Dim strSQL As String
        Dim TableName As String
        Dim LinkedTableName As String = String.Empty
        Dim InternalFieldName As String = String.Empty

        If oProperties Is Nothing Then
            oProperties = GetPropertyAttributes(PropInternalName)
        End If
        If IsNothing(oProperties) OrElse oProperties.Rows.Count < 1 Then
            Exit Function
        End If
        ' Only the first attribute row is used; internal names are looked up with equality, so one
        ' row is expected.
        Dim bUseMasterList As Boolean = CBool(oProperties.Rows(0)("UseMasterList"))
        Dim DataType As Integer = oProperties.Rows(0)("PropertyDataType")
        LinkedTableName = oProperties.Rows(0)("LinkedTableName").ToString
        InternalFieldName = oProperties.Rows(0)("InternalFieldName").ToString
        TableName = oProperties.Rows(0)("TableName").ToString
        Dim bMandatoryItem As Boolean = CBool(oProperties.Rows(0)("MandatoryItem"))

        ' Mandatory properties other than the manufacturer take their distinct values from the
        ' matching column of Components. The manufacturer reads its own master table instead.
        If bMandatoryItem = True Then
            If PropInternalName.ToUpper(ocolInfoC) <> "MANUFACTURER" Then
                ' Square brackets let a field name that contains spaces or matches a reserved word
                ' still be used as a column.
                strSQL = "Select Distinct [" & InternalFieldName & "] From Components" ' changed to Based on new schema 
                strSQL = strSQL & " order by [" & InternalFieldName & "]"
            Else
                strSQL = "Select [" & InternalFieldName & "] From " & TableName
                strSQL = strSQL & " order by [" & InternalFieldName & "]"
            End If

        Else
            ' A master-list property reads its values in full from the master table. Otherwise the
            ' distinct values already stored in the linked table are used.
            If bUseMasterList Then
                strSQL = "Select [" & InternalFieldName & "] From " & TableName
                strSQL = strSQL & " order by [" & InternalFieldName & "]"
            Else
                strSQL = "Select Distinct [" & InternalFieldName & "] From " & LinkedTableName
                strSQL = strSQL & " order by [" & InternalFieldName & "]"
            End If
        End If

        Return FillUsingAdapterAndReturnDataTable(strSQL, InternalFieldName)
    End Function

    ''' <summary>
    ''' Redirects the PortSizeLoadSense property to read the PortSize field. Any error from the
    ''' update is swallowed, so callers carry on whether it ran or not.
    ''' </summary>
    Private Sub changePortSizeLoadSenseInternalFieldName()

        Try
            Dim sSQL As String = "Update Properties Set InternalFieldName = 'PortSize' Where InternalName = 'PortSizeLoadSense'"
            TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
        Catch excThrown As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the model properties of one type with their per-type sort key and visibility,
    ''' ordered by sort key. On any error it returns Nothing, so callers must check for it.
    ''' </summary>
    Public Function GetComponentModelProperties(ByVal comTypeId As Integer) As DataTable
        Dim dt As DataTable
        Try

            Dim strSQL As String = "Select ComponentProperties.PropertyID, InternalName,DisplayName,DisplayProperty,UseMasterList, PropertyDataType, UnitCategory, ComponentProperties.SortKey,ComponentProperties.IsVisible,MandatoryItem,TableName,LinkedTableName,InternalFieldName FROM Properties, ComponentProperties Where ComponentProperties.ComponentTypeId=" & comTypeId
            strSQL += " And ComponentProperties.PropertyId=Properties.PropertyId order by sortkey"
            dt = Me.FillUsingAdapterAndReturnDataTable(strSQL, "ModelProperties")
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the union of model properties over several types. The per-type SortKey and IsVisible
    ''' columns are left out so that DISTINCT folds a property shared by several types into one row.
    ''' The result is unordered, and on error it returns Nothing.
    ''' </summary>
    Public Function GetComponentModelProperties(ByVal comTypeId() As Integer) As DataTable
        Dim dt As DataTable
        Try

            Dim strSQL As String = "Select distinct ComponentProperties.PropertyID, InternalName,DisplayName,DisplayProperty,UseMasterList, PropertyDataType, UnitCategory, MandatoryItem,TableName,LinkedTableName,InternalFieldName FROM Properties, ComponentProperties "
            strSQL += " where ComponentProperties.PropertyId=Properties.PropertyId And  ComponentProperties.ComponentTypeId IN("
            If comTypeId.Length = 1 Then
                If Not DBNull.Value.Equals(comTypeId(0)) Then
                    strSQL += comTypeId(0).ToString()
                End If
                strSQL += ")"
            ElseIf comTypeId.Length > 1 Then
                ' For ids {2,5,8} this appends "2", then ",5" and ",8", then closes the list.
                strSQL &= comTypeId(0)
                For iCntr As Integer = 1 To comTypeId.Length - 1
                    strSQL += "," & comTypeId(iCntr)
                Next
                strSQL += ")"
            End If

            dt = Me.FillUsingAdapterAndReturnDataTable(strSQL, "ModelProperties")
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the design properties that the first type has and every other passed type also
    ''' links. The result is ordered by the first type's sort key.
    ''' </summary>
    Public Function GetComponentDesignProperties(ByVal compTypeIds As Integer()) As DataTable
        Dim strSQL As String
        ' Up to ten ids are handled in one statement with nested IN subqueries. Longer lists fall
        ' through to the row-by-row check below.
        If compTypeIds.Length <= 10 Then
            strSQL = "Select  ComponentDesignProperties.PropertyId,ComponentDesignProperties.sortkey, DesignProperties.DisplayName from DesignProperties, ComponentDesignProperties Where ComponentDesignProperties.ComponentTypeId  = " & compTypeIds(0)
            strSQL += " And ComponentDesignProperties.PropertyId=DesignProperties.PropertyId "
            Dim dt As DataTable
            If compTypeIds.Length > 1 Then
                For counter As Integer = 1 To compTypeIds.Length - 1
                    ' Each further id adds an "And PropertyId In (Select ... Where ComponentTypeId
                    ' = n" clause. For ids {1,2,3} two clauses are opened, and the next loop
                    ' appends two closing brackets to balance them.
                    strSQL &= " And ComponentDesignProperties.PropertyId In (Select  ComponentDesignProperties.PropertyId from ComponentDesignProperties Where ComponentTypeId  = " & compTypeIds(counter)
                Next
                For counter As Integer = 1 To compTypeIds.Length - 1
                    strSQL &= ")"
                Next
            End If
            strSQL += " order by ComponentDesignProperties.sortkey"
            dt = FillUsingAdapterAndReturnDataTable(strSQL, "DesignProperties")
            Return dt
        End If


        ' Long-list path: load the first type's design properties, then drop those not linked to
        ' the remaining types.
        strSQL = "Select  ComponentDesignProperties.PropertyId,ComponentDesignProperties.sortkey, DesignProperties.DisplayName from DesignProperties, ComponentDesignProperties Where ComponentDesignProperties.ComponentTypeId  = " & compTypeIds(0)
        strSQL += " And ComponentDesignProperties.PropertyId=DesignProperties.PropertyId "
        strSQL += " order by ComponentDesignProperties.sortkey"

        Dim _dt As DataTable = FillUsingAdapterAndReturnDataTable(strSQL, "DesignProperties")
        Dim ComponentTypeIds As String = compTypeIds(1)
        For counter As Integer = 1 To compTypeIds.Length - 1
            ComponentTypeIds += "," & compTypeIds(counter)
        Next

        ' The loop advances the index only when a row is kept. After RemoveAt the next row moves
        ' into the same index, and the count is re-read so the loop still ends.
        Dim dtCount As Integer = _dt.Rows.Count
        Dim currentIndex As Integer = 0
        While currentIndex < dtCount
            Dim propid As Integer = _dt.Rows(currentIndex)("PropertyId")
            ' Counts how many of the listed types link this property. It assumes one
            ' ComponentDesignProperties row per type and property pair, so a property linked by
            ' all the other types gives a count equal to Length - 1.
            strSQL = "Select   Count(*) from ComponentDesignProperties Where PropertyId = " & propid
            strSQL &= " And ComponentTypeId In ( " & ComponentTypeIds & ")"
            Dim linkedTypeCount As Integer = GetIntegerValueUsingCommandExecuteScalar(strSQL)
            ' For twelve ids, a property is kept only when its count is 11. Any other count
            ' removes it from the result.
            If (compTypeIds.Length - 1) <> linkedTypeCount Then
                _dt.Rows.RemoveAt(currentIndex)
                dtCount = _dt.Rows.Count
            Else
                currentIndex += 1
            End If

        End While

        Return _dt
    End Function


    ''' <summary>
    ''' Integer.Parse with the invariant culture means only a plain integer reaches the SQL. A
    ''' non-numeric id raises a FormatException that is not caught here.
    ''' </summary>
    Public Function GetCompCustProperty(ByVal comTypeId As String) As DataTable
        Dim strSQL As String = "Select ComponentProperties.PropertyID, InternalName,DisplayName,DisplayProperty,UseMasterList, PropertyDataType, UnitCategory, ComponentProperties.SortKey,ComponentProperties.IsVisible,MandatoryItem,TableName,LinkedTableName,InternalFieldName FROM Properties, ComponentProperties Where ComponentProperties.ComponentTypeId=" & Integer.Parse(comTypeId.Trim, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)

        strSQL += " And ComponentProperties.PropertyId=Properties.PropertyId order by sortkey"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ModelProperties")
    End Function

    Public Function GetComponentDesignProperties(ByVal comTypeId As String) As DataTable
        ' This is the design-property counterpart of GetCompCustProperty: one type, parsed the
        ' same way, ordered by the per-type sort key.
        Dim strSQL As String = "Select ComponentDesignProperties.PropertyID, InternalName,DisplayName,DisplayProperty,PropertyDataType,UnitCategory,ComponentDesignProperties.SortKey,ComponentDesignProperties.IsVisible FROM DesignProperties, ComponentDesignProperties Where ComponentDesignProperties.ComponentTypeId=" & Integer.Parse(comTypeId.Trim, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        strSQL += " And ComponentDesignProperties.PropertyId=DesignProperties.PropertyId order by sortkey"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DesignProperties")

    End Function
    Public Function GetDisplayableModelProperties(ByVal ComponentTypeID As Integer) As DataTable
        Dim strSQL As String
        Dim IsDisplayProp As Boolean = True
        ' Joins Properties with the link table for one type and keeps only properties flagged as
        ' displayable, ordered by display name. The parameterless overload below does the same
        ' without the type filter.
        strSQL = "Select * From Properties,ComponentProperties where Properties.PropertyID = ComponentProperties.PropertyID And Properties.DisplayProperty = " & GetBooleanValue(IsDisplayProp) & " And ComponentProperties.ComponentTypeId  =" & ComponentTypeID & " order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DisplayableProperties")

    End Function
    Public Function GetDisplayableModelProperties() As DataTable
        Dim strSQL As String
        Dim IsDisplayProp As Boolean = True
        strSQL = "Select * From Properties where DisplayProperty = " & GetBooleanValue(IsDisplayProp) & " order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DisplayableProperties")

    End Function
    ''' <summary>
    ''' Returns the model properties common to every symbol-bearing type of the application. It
    ''' reads the type ids with a data reader on oConn and intersects each type's property list with
    ''' the running result.
    ''' </summary>
    Public Function GetCommonProperties(ByVal AppID As Integer) As DataTable

        Dim ModelPropertyData As DataTable
        Dim strSQL As String
        Dim ModelProperties As New DataTable
        strSQL = "Select ComponentTypeID From ComponentTypes where ApplicationID = " & AppID & " And HasSymbol = " & GetBooleanValue(True) & " order by ComponentTypeID "
        Dim oDTCmd As New OleDbCommand(strSQL, oConn)
        Dim oDTRead As OleDbDataReader = oDTCmd.ExecuteReader
        Dim bFirstType As Boolean = True
        Try
        While oDTRead.Read
            strSQL = "Select Properties.PropertyID , Properties.DisplayName ,Properties.InternalName From Properties INNER JOIN ComponentProperties On Properties.PropertyID=ComponentProperties.PropertyID where ComponentProperties.ComponentTypeID = " & oDTRead("ComponentTypeID") & ""
            ModelPropertyData = FillUsingAdapterAndReturnDataTable(strSQL, "ModelProperties")

            ' The first type's properties seed the result. For example, if type A has {1,2,3} and
            ' type B has {2,3,4}, the result becomes {2,3}.
            If bFirstType Then
                ModelProperties = ModelPropertyData
                bFirstType = False
            Else
                Try
                    ' Walks backwards so RemoveAt does not shift rows not yet visited. A property
                    ' ID missing from the current type's list is removed.
                    For skipcount As Integer = ModelProperties.Rows.Count - 1 To 0 Step (-1)
                        Dim colname As String = "PropertyID =" & ModelProperties.Rows(skipcount)(0)
                        Dim dr As DataRow() = ModelPropertyData.Select(colname)

                        If dr.Length = 0 Then
                            ModelProperties.Rows.RemoveAt(skipcount)
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
        End While
        Finally
            ' The reader is closed in Finally so oConn is freed even when a query inside the loop
            ' throws. If the application has no such types, an empty table with no columns is
            ' returned.
            oDTRead.Close()
        End Try


        Return ModelProperties
    End Function

    Public Function GetAccesCommonProperties(ByVal AppID As Integer) As DataTable
        Dim strSQL As String
        Dim ModelProperties As New DataTable
        strSQL = "Select Properties.PropertyID,  Properties.DisplayName ,Properties.InternalName,Properties.PropertyDataType"
        strSQL &= " From Properties INNER Join ComponentProperties On Properties.PropertyID = ComponentProperties.PropertyID "
        ' Limits the rows to property links of the application's types that have no symbol.
        strSQL &= " Where ComponentProperties.ComponentTypeID In( Select ComponentTypeID From ComponentTypes where ApplicationID =  " & AppID & " And HasSymbol = " & GetBooleanValue(False) & " )"
        strSQL &= " group by Properties.PropertyID , Properties.DisplayName, Properties.InternalName, Properties.PropertyDataType"
        ' HAVING keeps a property only if its link count equals the number of those types. With
        ' three such types, a property linked to all three is kept and one linked to two is
        ' dropped, assuming one link row per type.
        strSQL &= " having count(Properties.PropertyID) = (Select COUNT(ComponentTypeID) From ComponentTypes where ApplicationID =  " & AppID & " And HasSymbol = " & GetBooleanValue(False) & " )"
        ModelProperties = FillUsingAdapterAndReturnDataTable(strSQL, "ModelProperties")
        Return ModelProperties
    End Function
    ''' <summary>
    ''' Has no HAVING clause, so this returns each property linked to any symbol-less type with the
    ''' given name, once per property thanks to GROUP BY.
    ''' </summary>
    Public Function GetAccesCommonProperties(ByVal ComponentType As String) As DataTable
        Dim strSQL As String
        Dim ModelProperties As New DataTable
        strSQL = "Select Properties.PropertyID,  Properties.DisplayName ,Properties.InternalName,Properties.PropertyDataType"
        strSQL &= " From Properties INNER Join ComponentProperties On Properties.PropertyID = ComponentProperties.PropertyID "
        strSQL &= " Where ComponentProperties.ComponentTypeID In( Select ComponentTypeID From ComponentTypes where ComponentType =  " & "'" & Replace(ComponentType, "'", "''") & "'" & " And HasSymbol = " & GetBooleanValue(False) & " )"
        strSQL &= " group by Properties.PropertyID , Properties.DisplayName, Properties.InternalName, Properties.PropertyDataType"
        ModelProperties = FillUsingAdapterAndReturnDataTable(strSQL, "ModelProperties")
        Return ModelProperties
    End Function

    ''' <summary>
    ''' Gives the same per-property grouping as above but across every application's symbol-less
    ''' types, again without a common-to-all condition.
    ''' </summary>
    Public Function GetAllAccesCommonProperties() As DataTable
        Dim strSQL As String
        Dim ModelProperties As New DataTable
        strSQL = "Select Properties.PropertyID,  Properties.DisplayName ,Properties.InternalName,Properties.PropertyDataType"
        strSQL &= " From Properties INNER Join ComponentProperties On Properties.PropertyID = ComponentProperties.PropertyID "
        strSQL &= " Where ComponentProperties.ComponentTypeID In( Select ComponentTypeID From ComponentTypes where  HasSymbol = " & GetBooleanValue(False) & " )"
        strSQL &= " group by Properties.PropertyID , Properties.DisplayName, Properties.InternalName, Properties.PropertyDataType"
        ModelProperties = FillUsingAdapterAndReturnDataTable(strSQL, "ModelProperties")
        Return ModelProperties
    End Function

    Public Function GetProperties() As DataTable
        Dim strSQL As String = "Select * From Properties order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Property")
    End Function
    Public Function GetPropertiesWithMasterList() As DataTable
        'v109 - added properties (like system altitude) that are associated with a table, but not on master list.
        Dim strSQL As String = "Select * From Properties Where TableName In(Select distinct TableName From Properties where UseMasterList = " & GetBooleanValue(True) & ") order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Properties")
    End Function
    Public Function GetPropertyDisplayNames() As DataTable
        Dim strSQL As String = "Select DisplayName From Properties"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "PropertyDisplayNames")
    End Function

    Public Function GetManufacturerAndComponentTypeID() As DataTable
        ' DISTINCT gives each manufacturer and type pairing that occurs in Components once.
        Dim strSQL As String = "Select Distinct ManufacturerID,ComponentTypeID From Components"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ManufacturerAndComponentTypes")

    End Function


    Public Function GetMandatoryProperties() As DataTable
        ' Returns every property row flagged as mandatory, the same flag that
        ' GetModelPropertyValues uses to read values from Components.
        Dim strsql As String = "Select * From Properties Where MandatoryItem = " & GetBooleanValue(True) & ""
        Return FillUsingAdapterAndReturnDataTable(strsql, "MandatoryProperties")
    End Function
    Public Function GetDisplayableDesignProperties(ByVal ComponentTypeID As Integer) As DataTable
        Dim IsDisplayProp As Boolean = True
        ' Design-property version of GetDisplayableModelProperties: joins DesignProperties with
        ' the type's link rows and keeps displayable ones, ordered by display name.
        Dim strSQL As String = "Select * From DesignProperties,ComponentDesignProperties where DesignProperties.PropertyId = ComponentDesignProperties.PropertyId And DesignProperties.DisplayProperty = " & GetBooleanValue(IsDisplayProp) & " And ComponentDesignProperties.ComponentTypeId  =" & ComponentTypeID & " order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DisplayableDesignProperties")

    End Function
    Public Function GetDisplayableDesignProperties() As DataTable
        Dim IsDisplayProp As Boolean = True
        Dim strSQL As String = "Select * From DesignProperties where DisplayProperty = " & GetBooleanValue(IsDisplayProp) & " order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DisplayableDesignProperties")

    End Function
    Public Function GetDesignProperties() As DataTable
        Dim strSQL As String = "Select * From DesignProperties "

        Return FillUsingAdapterAndReturnDataTable(strSQL, "DesignProperties")

    End Function

    ''' <summary>
    ''' Returns the declared length of one column. Under the SQL library it reads
    ''' CHARACTER_MAXIMUM_LENGTH from INFORMATION_SCHEMA for the dbo schema; otherwise it uses the
    ''' OLE DB column schema. Any error yields an empty table rather than an exception.
    ''' </summary>
    Public Function GetComponentsLength(ByVal tableName As String, ByVal columnName As String) As DataTable
        Try
            Dim dt As DataTable
            ' The shared utility object is created on first use so its UseSQLLibrary setting can
            ' be read.
            If MiscFunctions.outility Is Nothing Then
                MiscFunctions.outility = New HyDrawLibraryManager_Utility.CUtility
            End If
            If MiscFunctions.outility.UseSQLLibrary Then
                ' Both names are quote-doubled because they go into string literals, not brackets.
                Dim str As String = "SELECT CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '" & Replace(tableName, "'", "''") & "' AND TABLE_SCHEMA = 'dbo' AND COLUMN_NAME = '" & Replace(columnName, "'", "''") & "'"
                dt = FillUsingAdapterAndReturnDataTable(str, tableName)
            Else
                dt = GetFieldSize(tableName, columnName)
            End If
            Return dt
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    Public Function GetFieldSize(ByVal TableName As String, ByVal ColumnName As String) As DataTable
        ' A separate connection is built from oConn's connection string so the schema query leaves
        ' the shared connection untouched. Using disposes it on every exit path.
        Using oConnection As New OleDbConnection(oConn.ConnectionString)
            Try
                oConnection.Open()
                ' The OLE DB Columns restriction order is catalog, schema, table and column.
                ' Catalog and schema stay Nothing, so any value matches, and the table and column
                ' filter the rows.
                Dim restrictions As String() = New String(3) {}
                restrictions(2) = TableName
                ' NOTE: Must placed the column name in the 3rd restrictions element
                restrictions(3) = ColumnName
                Dim dtColumns As DataTable = oConnection.GetSchema("Columns", restrictions)
                Return dtColumns
            Catch
                ' Any failure opening the connection or reading the schema gives an empty table,
                ' so callers see no rows instead of an exception.
                Return New DataTable
            End Try
        End Using
    End Function


    Public Function GetPropertyAttributes(ByVal InternalName As String) As DataTable
        ' Fetches the full Properties row for one internal name. GetModelPropertyValues uses it
        ' when it is not given the attributes.
        Dim strSQL As String = "Select * From Properties Where InternalName ='" & Replace(InternalName, "'", "''") & "'"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "PropertyAttributes")
    End Function
    Public Function GetTableData(ByVal TableName As String) As DataTable
        ' The name is bracketed and any ] is doubled, so a name such as Sizes]X becomes [Sizes]]X]
        ' and still refers to one table. The result table takes the raw name.
        Dim strSQL As String = "Select * From [" & TableName.Replace("]", "]]") & "]"
        Return FillUsingAdapterAndReturnDataTable(strSQL, TableName)
    End Function

    ''' <summary>
    ''' ComponentAccessories maps a parent ModelCodeID to accessory model codes. This returns each
    ''' accessory's component details, manufacturer and quantity for the given parent.
    ''' </summary>
    Public Function GetLinkAccessoryData(ByVal modelCodeID As Integer) As DataTable
        Dim strSQL As String = "Select  ModelCode,Description,Manufacturer,Components.ModelCodeID,ComponentTypeID,ComponentAccessories.Qty from Components,Manufacturer,ComponentAccessories "
        strSQL &= " Where  Manufacturer.ManufacturerID = Components.ManufacturerID and Components.ModelCodeID = ComponentAccessories.AccessoryModelCodeID And  ComponentAccessories.ModelCodeID = " & modelCodeID
        Return FillUsingAdapterAndReturnDataTable(strSQL, "AccessoryData")
    End Function
    Public Function GetDocuments() As DataTable
        ' The three joins link each document to its description, sub-folder and main folder,
        ' giving the file name, category description, folder name and folder path.
        Dim strSQL As String = "SELECT DocumentID,FileName,Description,FolderName,FolderPath From Document,DocumentDescription,DocumentMainFolders,DocumentSubFolders Where Document.DescriptionID=DocumentDescription.DescriptionID  and Document.SubFolderID=DocumentSubFolders.SubFolderID and  DocumentSubFolders.FolderID =DocumentMainFolders.FolderID"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Documents")
    End Function
    Public Function GetDocuments(ByVal DocCategory As String) As DataTable
        Dim strSQL As String = "SELECT DocumentID,FileName,Description,FolderName,FolderPath From Document,DocumentDescription,DocumentMainFolders,DocumentSubFolders Where Document.DescriptionID=DocumentDescription.DescriptionID  and Document.SubFolderID=DocumentSubFolders.SubFolderID and  DocumentSubFolders.FolderID =DocumentMainFolders.FolderID and DocumentDescription.Description = " & AddQuotes(DocCategory)
        Return FillUsingAdapterAndReturnDataTable(strSQL, "Documents")

    End Function
    ''' <summary>
    ''' Filters by category, by file-name prefix, by both, or, when both are blank, not at all. This
    ''' overload also returns isWebFolder.
    ''' </summary>
    Public Function GetDocuments(ByVal DocCategory As String, ByVal FileName As String) As DataTable

        Dim strSQL As String = "SELECT DocumentID,FileName,Description,FolderName,FolderPath,isWebFolder From Document,DocumentDescription,DocumentMainFolders,DocumentSubFolders Where Document.DescriptionID=DocumentDescription.DescriptionID  and Document.SubFolderID=DocumentSubFolders.SubFolderID and  DocumentSubFolders.FolderID =DocumentMainFolders.FolderID"
        ' Both blank adds no filter, so every document is returned.
        If DocCategory.Trim = String.Empty And FileName.Trim = String.Empty Then
        ElseIf FileName.Trim = String.Empty Then
            strSQL &= " and DocumentDescription.Description = " & AddQuotes(DocCategory)
        ElseIf DocCategory.Trim = String.Empty Then
            ' The file name is matched as a prefix with its single quotes doubled; the category
            ' goes through AddQuotes.
            strSQL &= " and Document.FileName Like '" & Replace(FileName, "'", "''") & "%'"

        Else
            strSQL &= " and DocumentDescription.Description = " & AddQuotes(DocCategory)

            strSQL &= " and Document.FileName Like '" & Replace(FileName, "'", "''") & "%'"
        End If

        Return FillUsingAdapterAndReturnDataTable(strSQL, "Documents")
    End Function
    Public Function GetDocumentDescriptions() As DataTable
        ' Returns the category descriptions sorted alphabetically; the following methods return
        ' the raw main-folder and sub-folder tables.
        Dim strSQL As String = "SELECT Description from DocumentDescription order by Description"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DocumentDescriptions")
    End Function
    Public Function GetDocumentRootFolders() As DataTable
        Dim strSQL As String = "SELECT * from DocumentMainFolders"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DocumentMainFolders")
    End Function
    Public Function GetDocumentSubFolders() As DataTable
        Dim strSQL As String = "SELECT * from DocumentSubFolders"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DocumentSubFolders")
    End Function

End Class
