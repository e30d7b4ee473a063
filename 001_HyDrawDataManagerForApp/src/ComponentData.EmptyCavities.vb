Option Strict Off
Option Explicit On
Imports VestLocalization
Imports HyDrawSystem

Partial Public Class ComponentData
    Implements IDisposable



#Region "Class Variables"

#End Region


#Region "Interface Instance Data"

    ''' <summary>
    ''' Shared by the lookup and insert queries so that a type row created by AddEmptyCavityType is
    ''' the same row that GetEmptyCavityTypeID and GetEmptyCavityCategoryID find again.
    ''' </summary>
    Private Const EmptyCavityInternalName As String = "EmptyCavity"


    ''' <summary>
    ''' Resolves the category ID in one query: the subquery finds the empty-cavity TypeID for the
    ''' application, and the outer query matches the category text under that type. The caller gets
    ''' 0 when the category is not found or the query fails.
    ''' </summary>
    Public Function GetEmptyCavityCategoryID(Category As String, ApplicationID As Short) As Short

        Try
            ' Single quotes in Category are doubled so the text stays inside its SQL literal; for
            ' example O'Ring becomes 'O''Ring'. The internal name and the numeric ApplicationID
            ' need no escaping here.
            Dim str As String = "SELECT CategoryID FROM InterfaceEmptyCategory WHERE TypeID = " _
                                & "(Select TypeID from InterfaceEmptyCavityType where InternalName = '" _
                                & EmptyCavityInternalName & "' AND ApplicationID = " _
                                & ApplicationID.ToString & ") AND Category = '" & Replace(Category, "'", "''") & "'"
            ' The Integer result is narrowed to Short under Option Strict Off. A value above 32767
            ' raises an OverflowException, which the Catch below turns into 0.
            GetEmptyCavityCategoryID = GetIntegerValueUsingCommandExecuteScalar(str)
        Catch ex As Exception
            ' Nothing for a Short is 0, so a failure looks the same to callers as "no such
            ' category".
            GetEmptyCavityCategoryID = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Finds the empty-cavity type row for the application and creates it on first use. Callers
    ''' therefore never need to seed InterfaceEmptyCavityType before adding categories.
    ''' </summary>
    Private Function GetEmptyCavityTypeID(ApplicationID As Short) As Short
        Try
            Dim str As String = "Select TypeID from InterfaceEmptyCavityType where InternalName = '" & EmptyCavityInternalName & "' AND ApplicationID = " & ApplicationID.ToString
            Dim TypeID As Short = GetIntegerValueUsingCommandExecuteScalar(str)
            ' For a Short, "= Nothing" is a test for 0, so a zero result is treated as "no type
            ' row yet" and triggers the insert.
            If TypeID = Nothing Then
                Dim IsAdded As Boolean = AddEmptyCavityType(ApplicationID)
                If IsAdded = True Then
                    ' The same SELECT is run again to read the ID the database assigned to the new
                    ' row. If the insert returned False, TypeID stays 0 and 0 is returned.
                    TypeID = GetIntegerValueUsingCommandExecuteScalar(str)
                End If
            End If
            Return TypeID
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts the single type row for an application, using fixed display name, internal name and
    ''' symbol folder values. Its Boolean result tells GetEmptyCavityTypeID whether re-reading the
    ''' ID is worthwhile.
    ''' </summary>
    Private Function AddEmptyCavityType(ApplicationID As Short) As Boolean

        Try
            Dim TypeName As String = "Empty Cavity"
            Dim InternalName As String = EmptyCavityInternalName
            Dim SymbolPath As String = "Miscellaneous Symbols"
            ' ApplicationID is a Short and is concatenated as a number. The other three values are
            ' constants that contain no quotes, so they are not escaped.
            Dim str As String = "Insert Into InterfaceEmptyCavityType(TypeName, InternalName, ApplicationID, SymbolPath) Values('" & TypeName & "', '" & InternalName & "', " & ApplicationID & ", '" & SymbolPath & "')"
            Return TransactedCommandExicuteNonQuery(str, "", 0, 0)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Adds a category under the application's empty-cavity type, creating that type first if it is
    ''' missing. The category text is written to both Category and Description.
    ''' </summary>
    Public Function AddEmptyCavityCategory(Category As String, ApplicationID As Short) As Boolean

        Try
            Dim TypeID As Short = GetEmptyCavityTypeID(ApplicationID)
            ' CType(TypeID, String) places the numeric ID unquoted in the VALUES list, while both
            ' text columns use the doubled-quote escaping.
            Dim str As String = "Insert Into InterfaceEmptyCategory(Category, TypeID, Description) Values('" & Replace(Category, "'", "''") & "'," & CType(TypeID, String) & ", '" & Replace(Category, "'", "''") & "')"
            Return TransactedCommandExicuteNonQuery(str, "", 0, 0)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds a named empty cavity to a category, but only when GetCavityID finds a cavity ID for the
    ''' name and DefinedBy pair. Otherwise nothing is written and False is returned.
    ''' </summary>
    Public Function AddEmptyCavityName(CavityName As String, CategoryID As Short, SymbolName As String, DefinedBy As String) As Boolean
        Try
            Dim CavityNameID As Integer = GetCavityID(CavityName, DefinedBy)
            ' For an Integer, "<> Nothing" means "not 0". A zero ID therefore stops the insert.
            If CavityNameID <> Nothing Then
                ' CavityName fills both Name and Description, and the resolved CavityNameID links
                ' the new row to the cavity record. SymbolName is escaped the same way as the
                ' other text values.
                Dim str As String = "Insert Into InterfaceEmptyCavity(Name, CategoryID, Description, CavityNameID, SymbolName) Values('" & Replace(CavityName, "'", "''") & "', " & CategoryID.ToString & ", '" & Replace(CavityName, "'", "''") & "', " & CavityNameID.ToString & ", '" & Replace(SymbolName, "'", "''") & "')"
                Return TransactedCommandExicuteNonQuery(str, "", 0, 0)
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Has no Try block, so a database error reaches the caller. When called from
    ''' IsPropertyLinkedWithEmptyCavity or UpdateEmptyCavitiesProperties, that caller's Catch
    ''' handles it.
    ''' </summary>
    Public Function GetPropertyIDFromInternalName(InternalName As String) As Integer
        Dim str As String = "SELECT PropertyID FROM Properties WHERE InternalName = '" & Replace(InternalName, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(str)
    End Function

    ''' <summary>
    ''' Looks the cavity up by its Name text. The same name is what AddEmptyCavityName stored, so a
    ''' name added there can be found here.
    ''' </summary>
    Public Function GetInterfaceCavityID(CavityName As String) As Integer
        Dim str As String = "SELECT InterfaceCavityID FROM InterfaceEmptyCavity WHERE Name = '" & Replace(CavityName, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(str)
    End Function

    ''' <summary>
    ''' Builds a COUNT query whose two IDs come from separate lookups, so each call costs three
    ''' round trips.
    ''' </summary>
    Private Function IsPropertyLinkedWithEmptyCavity(CavityName As String, PropInternalName As String) As Boolean

        Try
            ' Both helper results are concatenated as bare numbers. An unknown cavity or property
            ' therefore becomes ID 0 in the WHERE clause.
            Dim str As String = "SELECT Count(*) FROM InterfaceCavityPropertyValue WHERE InterfaceCavityID = " & GetInterfaceCavityID(CavityName) & " AND PropertyID =" & GetPropertyIDFromInternalName(PropInternalName)
            Dim ReturnValue As Integer = GetIntegerValueUsingCommandExecuteScalar(str)

            ' A count of 0 compares equal to Nothing and means "not linked". Any positive count,
            ' including duplicate rows, means linked.
            If ReturnValue = Nothing Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Upserts each property value for the cavity. For every PropertySpec, an existing
    ''' InterfaceCavityPropertyValue row is updated; otherwise a new one is inserted. The loop stops
    ''' and returns False at the first statement that fails, and the statements already run by then
    ''' are not undone here.
    ''' </summary>
    Public Function UpdateEmptyCavitiesProperties(ByVal oProps As HyDrawSystem.Properties, ByVal CavityName As String, ByRef strMsg As String, UnitType As Utilities.EnumUnitType) As Boolean
        Try
            ' The cavity ID is resolved once before the loop and narrowed to Short. Every
            ' statement in the loop reuses it.
            Dim InterfaceCavityID As Short = GetInterfaceCavityID(CavityName)
            For Each prop As HyDrawSystem.PropertySpec In oProps
                Dim PropertyID As Short = GetPropertyIDFromInternalName(prop.InternalName)
                ' IsPropertyLinkedWithEmptyCavity resolves the cavity and property IDs again by
                ' name, separately from the values held in InterfaceCavityPropertyValue and
                ' PropertyID above.
                If IsPropertyLinkedWithEmptyCavity(CavityName, prop.InternalName) = True Then
                    Dim str As String = "UPDATE InterfaceCavityPropertyValue SET PropertyValue='" & Replace(prop.Value, "'", "''") & "' WHERE InterfaceCavityID = " & InterfaceCavityID & " AND PropertyID =" & PropertyID
                    If Not TransactedCommandExicuteNonQuery(str, "", 0, 0) Then Return False
                Else
                    Dim str As String = "INSERT INTO InterfaceCavityPropertyValue(InterfaceCavityID, PropertyID, PropertyValue) VALUES(" & InterfaceCavityID.ToString & ", " & PropertyID.ToString & ", '" & Replace(prop.Value, "'", "''") & "')"
                    If Not TransactedCommandExicuteNonQuery(str, "", 0, 0) Then Return False
                End If
            Next
            Return True
        Catch ex As Exception
            ' strMsg is written only on an exception. It combines the exception text with a
            ' localized message, so a False return caused by a failed statement leaves strMsg
            ' unchanged.
            strMsg = ex.Message & "  " & oResManager.GetString("ErrorOccurredWhileUpdatingEmptyCavitiesProperties")
            Return False
        End Try
    End Function

#End Region

    Public Function getModelCodeInfobyModelCode(modelCode As String) As DataTable

        ' Quotes are doubled once, here, so both SQL branches below receive the escaped text.
        modelCode = modelCode.Replace("'", "''")

        ' The three tables are joined through conditions in the WHERE clause. A model code whose
        ' type or application row is missing therefore returns no rows.
        Dim strSql As String = " Select Components.ModelCodeID , Components.ModelCode  , ComponentTypes.ComponentType, Components.ApplicationID, Components.ComponentTypeID , Applications.Application  "
        strSql = strSql & " from Components ,ComponentTypes ,Applications "
        If MiscFunctions.UseSQLLibrary Then
            ' On the UseSQLLibrary path the literal carries the N prefix, so the model code is
            ' compared as Unicode text.
            strSql = strSql & " Where ModelCode =N'" & modelCode & "'  and "
        Else
            strSql = strSql & " Where ModelCode = '" & modelCode & "'  and "

        End If
        strSql = strSql & " ComponentTypes.ComponentTypeID = Components.ComponentTypeID  and "
        strSql = strSql & " Applications.ApplicationID = components.ApplicationID "


        Return FillUsingAdapterAndReturnDataTable(strSql, "ModelCodeInfo")
    End Function


    ''' <summary>
    ''' Builds a Properties collection for one model. The property definitions come from
    ''' GetComponentModelProperties, and the values come from the first row of GetModelDataForApp. A
    ''' blank model code or a compTypeID of 0 returns an empty collection without touching the
    ''' database.
    ''' </summary>
    Public Function GetModelPropertiesNew(modelCodeID As Integer, compTypeID As Integer, CompleteModelcode As String, unitType As Utilities.EnumUnitType) As Properties

        Dim props As New Properties

        If CompleteModelcode.Trim = String.Empty Then
            Return props
        End If

        If compTypeID = Nothing Then
            Return props
        End If

        Dim dtModelCodeData As DataTable = GetModelDataForApp(compTypeID, CompleteModelcode, unitType, False)
        Dim dtModelProps As DataTable = GetComponentModelProperties(compTypeID)

        ' One PropertySpec is created per definition row, in the row order that
        ' GetComponentModelProperties returns.
        For i As Integer = 0 To dtModelProps.Rows.Count - 1
            Dim modelProp As New PropertySpec
            modelProp.InternalName = CType(dtModelProps.Rows(i).Item("InternalName"), String)
            modelProp.Displayable = CType(dtModelProps.Rows(i).Item("DisplayProperty"), Boolean)
            modelProp.Visible = CType(dtModelProps.Rows(i).Item("IsVisible"), Boolean)
            modelProp.SortKey = CType(dtModelProps.Rows(i).Item("SortKey"), Integer)
            modelProp.Datatype = CType(dtModelProps.Rows(i).Item("PropertyDataType"), PropertySpec.EnumDataType)
            modelProp.UnitCategory = CType(dtModelProps.Rows(i).Item("UnitCategory"), Integer)


            ' Only ListType_R properties get a unit suffix. For example, DisplayName "Pressure"
            ' with default unit "bar" becomes "Pressure {bar}"; an empty default unit leaves the
            ' plain name.
            If modelProp.Datatype = PropertySpec.EnumDataType.ListType_R Then
                Dim UnitCategory As Integer = CType(dtModelProps.Rows(i).Item("UnitCategory"), Integer)
                Dim defUnit As String = mvarHyDrawGenData.GetDefaultUnit(UnitCategory, unitType)

                If defUnit.Trim = String.Empty Then
                    modelProp.Name = CType(dtModelProps.Rows(i).Item("DisplayName"), String)
                Else
                    modelProp.Name = CType(dtModelProps.Rows.Item(i).Item("DisplayName") & " {" & defUnit & "}", String)
                End If

            Else
                modelProp.Name = CType(dtModelProps.Rows(i).Item("DisplayName"), String)

            End If

            ' The match is case-insensitive. The caller's complete model code is used as-is
            ' instead of any stored column value.
            If modelProp.InternalName.ToUpper = "MODELCODE" Then
                modelProp.Value = CompleteModelcode
            Else

                ' Properties with no matching column in the model data get an empty value. When
                ' the column exists, the method expects at least one data row, since it reads
                ' Rows(0).
                If dtModelCodeData.Columns.Contains(modelProp.InternalName) Then
                    Dim value1 As String = CType(dtModelCodeData.Rows.Item(0).Item(modelProp.InternalName), String)
                    If modelProp.Datatype = PropertySpec.EnumDataType.ListType_R Then
                        ' ListType_R values are stored in the database unit and are converted here
                        ' to the unit system requested by unitType.
                        value1 = ConvertValueFromDBUnitToCurrentUnit(mvarHyDrawGenData, modelProp.InternalName, value1, unitType)

                    End If
                    modelProp.Value = value1
                Else
                    modelProp.Value = String.Empty
                End If
            End If

            ' Copying the value into InitalValue records the starting state, so later edits can be
            ' compared against it.
            modelProp.InitalValue = modelProp.Value
            props.AddProperty(modelProp)

            modelProp = Nothing
        Next

        Return props

    End Function

    ''' <summary>
    ''' Turns one search condition into SQL text. The "=" operator is handled as a LIKE match, and
    ''' any other operator is placed between the column name and the quoted value.
    ''' </summary>
    Private Function ExpressionBuild(Prop As String, paramval As String, param As String) As String
        If Prop = "=" Then ' Added for like condition 
            ' With no wildcard, the value becomes a contains-match: "abc" gives param LIKE
            ' '%abc%'.
            If Not paramval.Contains("%") Then
                Return param & " LIKE '%" & Replace(paramval.Trim, "'", "''") & "%'"
            Else
                ' Exactly one "%" that is neither first nor last splits the value into a prefix
                ' and a suffix. For example, "ab%cd" gives param LIKE 'ab%' AND param LIKE '%cd'.
                If paramval.IndexOf("%") <> 0 And paramval.LastIndexOf("%") <> paramval.Length - 1 And paramval.IndexOf("%") = paramval.LastIndexOf("%") Then
                    Dim parts() As String = paramval.Split("%".ToCharArray())
                    Return param & " LIKE '" & Replace(parts(0).Trim, "'", "''") & "%' AND " & param & " LIKE '%" & Replace(parts(1).Trim, "'", "''") & "'"
                Else
                    ' Any other use of "%" (leading, trailing or repeated, such as "%abc" or
                    ' "a%b%c") is passed through as the LIKE pattern unchanged.
                    Return param & " LIKE '" & Replace(paramval.Trim, "'", "''") & "'"
                End If
            End If
        Else
            ' No spaces are added around the operator. For example, Prop ">" with value "10" gives
            ' param>'10'.
            Return param & Prop & "'" & Replace(paramval.Trim, "'", "''") & "'"
        End If
    End Function

    ''' <summary>
    ''' TableName is spliced in as an identifier, following a naming pattern in which link table
    ''' Component&lt;T&gt; joins Components to master table &lt;T&gt; through a &lt;T&gt;ID column.
    ''' With TableName "Color", for example, the query returns the distinct Color.Color values for
    ''' models whose BaseModel equals ModelFamily.
    ''' </summary>
    Public Function GetMasterTableByModelFamily(ModelFamily As String, TableName As String) As DataTable
        Dim strsql As String = "Select distinct " & TableName & "." & TableName

        strsql += " From Component" & TableName & " , " & TableName & " where Component" & TableName _
        & ".ModelCodeID In( Select modelcodeID from components where BaseModel='" & Replace(ModelFamily, "'", "''") & "') and Component" _
        & TableName & "." & TableName & "ID=" & TableName & "." & TableName & "ID"
        Return FillUsingAdapterAndReturnDataTable(strsql, TableName)

    End Function

    ''' <summary>
    ''' Uses the same Component&lt;T&gt; and &lt;T&gt; pattern as GetMasterTableByModelFamily, but
    ''' selects the models by component type name, through a join to ComponentTypes, instead of by
    ''' BaseModel.
    ''' </summary>
    Public Function GetMasterTableByComponentType(ComponentType As String, TableName As String) As DataTable
        Dim strsql As String = "Select distinct " & TableName & "." & TableName

        strsql += " From Component" & TableName & " , " & TableName & " where Component" & TableName _
        & ".ModelCodeID In( Select modelcodeID from components,ComponentTypes where ComponentTypes.ComponentType='" & Replace(ComponentType, "'", "''") & "' and " & _
        "ComponentTypes.ComponentTypeID=Components.ComponentTypeID ) and Component" _
        & TableName & "." & TableName & "ID=" & TableName & "." & TableName & "ID"
        Return FillUsingAdapterAndReturnDataTable(strsql, TableName)

    End Function


    ''' <summary>
    ''' Returns the distinct symbol names in one library that are linked to models whose ModelCode
    ''' starts with PartOfModelCode. An empty prefix becomes LIKE '%' and matches every model.
    ''' </summary>
    Public Function GetSymbolsLinkedToModelCodeAndCompType(PartOfModelCode As String, ComponentTypeID As Integer, LibraryID As Integer) As DataTable
        Dim strSql As String = "Select Distinct SymbolName From symbolComponentLink "
        strSql += " Where  symbolComponentLink.LibraryID = " & LibraryID & " and ModelCodeId IN(Select ModelCodeID From Components "
        ' The type filter is added only when the prefix is non-blank and ComponentTypeID is
        ' positive. A blank prefix with a valid type therefore still matches all types.
        If PartOfModelCode.Trim <> String.Empty And ComponentTypeID > 0 Then
            strSql += " Where Components.ModelCode Like '" & Replace(PartOfModelCode, "'", "''") & "%' and Components.ComponentTypeID = " & ComponentTypeID & ")"
        Else
            strSql += " Where Components.ModelCode Like '" & Replace(PartOfModelCode, "'", "''") & "%')"
        End If


        Return FillUsingAdapterAndReturnDataTable(strSql, "SymbolNames")
    End Function

    ''' <summary>
    ''' Same prefix and type rules as the overload above, but symbol links from every library are
    ''' included.
    ''' </summary>
    Public Function GetSymbolsLinkedToModelCodeAndCompType(PartOfModelCode As String, ComponentTypeID As Integer) As DataTable
        Dim strSql As String = "Select Distinct SymbolName From symbolComponentLink "
        strSql += " Where ModelCodeId IN(Select ModelCodeID From Components "
        If PartOfModelCode.Trim <> String.Empty And ComponentTypeID > 0 Then
            strSql += " Where Components.ModelCode Like '" & Replace(PartOfModelCode, "'", "''") & "%' and Components.ComponentTypeID = " & ComponentTypeID & ")"
        Else
            strSql += " Where Components.ModelCode Like '" & Replace(PartOfModelCode, "'", "''") & "%')"
        End If


        Return FillUsingAdapterAndReturnDataTable(strSql, "SymbolNames")
    End Function


    ''' <summary>
    ''' Reads the component and manufacturer columns for one exact model code, then adds the
    ''' optional property columns for its component type. A blank model code returns Nothing rather
    ''' than an empty table.
    ''' </summary>
    Public Function GetModelDataForAppNew(modelCode As String, UnitType As Utilities.EnumUnitType, Optional IsAccessory As Boolean = False) As DataTable

        ' Escaping happens before the blank check. This does not change the result, because
        ' escaping cannot turn a blank string into a non-blank one.
        modelCode = modelCode.Replace("'", "''")

        If modelCode.Trim = String.Empty Then
            Return Nothing
        End If

        Dim strSql As String

        If MiscFunctions.UseSQLLibrary Then
            strSql = "Select ModelCodeID , ComponentTypeID , ModelCode ,BaseModel, Description, Manufacturer FROM Components,Manufacturer WHERE "

            strSql += " Components.ManufacturerID=Manufacturer.ManufacturerID"
            strSql += " and ModelCode = N'" & modelCode & "'"

        Else
            strSql = "Select ModelCodeID , ComponentTypeID , ModelCode ,BaseModel, Description, Manufacturer FROM Components,Manufacturer WHERE "

            strSql += " Components.ManufacturerID=Manufacturer.ManufacturerID"
            strSql += " and ModelCode = '" & modelCode & "'"

        End If
        ' The inner join on ManufacturerID means a component without a matching manufacturer row
        ' returns no data.
        Dim dtdata As DataTable = FillUsingAdapterAndReturnDataTable(strSql, "ComponentData")

        If dtdata IsNot Nothing AndAlso dtdata.Rows.Count > 0 Then

            ' DataTable.Select filter expressions also use doubled quotes as the escape, so the
            ' already-escaped modelCode serves the filter as well.
            Dim dr As DataRow() = dtdata.Select("ModelCode ='" & modelCode & "'")
            Dim comptypeid As Integer = CType(dr(0).Item("ComponentTypeID"), Integer)
            If comptypeid > 0 Then

                ' PopulateOptionalProperties receives the same table and works on it, and that
                ' table is the one returned below.
                Call PopulateOptionalProperties(dtdata, comptypeid, IsAccessory)
            End If
        End If

        Return dtdata

    End Function

    ''' <summary>
    ''' Returns the property definitions of a component type along with each property's unit and
    ''' unit precision. The UseSQLLibrary path does this in one query with a LEFT JOIN; the other
    ''' path reads the base rows and adds the data through helper calls. Any exception is swallowed
    ''' and Nothing is returned.
    ''' </summary>
    Public Function GetComponentModelPropertiesNew(comTypeId As Integer, unitType As String) As DataTable

        Try

            Dim str As String
            If MiscFunctions.UseSQLLibrary Then

                str = "  select distinct * from "
                str += " (Select ComponentProperties.PropertyID, InternalName,properties.DisplayName,DisplayProperty,UseMasterList, PropertyDataType, PropertyDataType.DisplayName as propertyType , UnitCategory, ComponentProperties.SortKey,ComponentProperties.IsVisible,MandatoryItem,TableName,LinkedTableName,InternalFieldName  "
                str += " FROM Properties, ComponentProperties ,PropertyDataType  Where ComponentProperties.ComponentTypeId=" & comTypeId & "  And ComponentProperties.PropertyId=Properties.PropertyId And Properties.PropertyDataType = PropertyDataType.PropertyTypeID ) table1 "
                str += " LEFT JOIN "
                str += " (SELECT ComponentProperties.PropertyID as temp , Unit.Unit ,Unit.UnitPrecision FROM Unit,  Unitcategory , ComponentProperties ,Properties  "
                ' Under Option Strict Off the string is converted to a number for this comparison.
                ' "1" selects the imperial unit column and any other number selects the metric
                ' one, while non-numeric text throws and leads to the Nothing return.
                If unitType = 1 Then
                    str += " Where Unit.UnitId = Unitcategory.UnitIDImperial and "
                Else
                    str += " Where Unit.UnitId = Unitcategory.UnitIDMetric and "
                End If
                str += " ComponentProperties.PropertyId=Properties.PropertyId and UnitCategory.UnitCategoryID = Properties.UnitCategory ) table2 "
                ' The LEFT JOIN keeps properties that have no unit category, with Unit and
                ' UnitPrecision left null. DISTINCT collapses the duplicate rows that table2
                ' produces when a property appears for several component types.
                str += " ON table1.PropertyID = table2.temp "
                str += " order by table1.sortkey "

                Return FillUsingAdapterAndReturnDataTable(str, "ComponentModelProperties")

            Else
                str = "Select ComponentProperties.PropertyID, properties.InternalName,properties.DisplayName,DisplayProperty,UseMasterList, PropertyDataType,  UnitCategory, ComponentProperties.SortKey,ComponentProperties.IsVisible,MandatoryItem,TableName,LinkedTableName,InternalFieldName  "

                str += " FROM Properties, ComponentProperties   Where ComponentProperties.ComponentTypeId=" & comTypeId & "  And ComponentProperties.PropertyId=Properties.PropertyId order by ComponentProperties.sortkey"

                Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(str, "ComponentModelProperties")

                ' This path needs the helpers to add the PropertyType display name and the unit
                ' columns, which the SQL-library query gets through its joins.
                Call AddPropertyDisplayNameToDataTable(dt, "PropertyType")
                Call AddUnitAndUnitPrecisionToDataTable(dt, CType(unitType, Utilities.EnumUnitType))

                Return dt

            End If
        Catch ex As Exception

        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the component type and application for one model. On the UseSQLLibrary path the
    ''' application name comes from a join; on the other path it is looked up in memory and added as
    ''' a new column.
    ''' </summary>
    Public Function GetModelComponentTypeAndApplication(ModelCodeID As Integer) As DataTable
        If MiscFunctions.UseSQLLibrary Then
            Dim strSql As String = "Select Components.ComponentTypeID,Application,ComponentType,Applications.ApplicationID From Components ,ComponentTypes, Applications Where "
            strSql += " ModelCodeID = " & ModelCodeID
            strSql += " and Applications.ApplicationID = Components.ApplicationID" & " and ComponentTypes.ComponentTypeID = Components.ComponentTypeID "

            Return FillUsingAdapterAndReturnDataTable(strSql, "ComponentTypeAndApplication")

        Else
            Dim str As String = "SELECT Components.ComponentTypeID, ComponentTypes.ComponentType, Components.ApplicationID " &
                "FROM Components INNER JOIN ComponentTypes ON ComponentTypes.ComponentTypeID = Components.ComponentTypeID " &
                "WHERE Components.ModelCodeID = " & ModelCodeID
            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(str, "ComponentTypeAndApplication")
            If dt IsNot Nothing Then
                ' Column 2 is ApplicationID in the SELECT above. The code expects at least one
                ' row, since it reads Rows(0) directly.
                Dim i As Integer = CType(dt.Rows(0).Item(2), Integer)
                Dim appname As String = mvarHyDrawGenData.GetApplicationName(i)
                ' The added column becomes index 3, which is why the next line writes to Item(3).
                ' Only the first row receives a name.
                dt.Columns.Add("Application")
                dt.Rows(0).Item(3) = appname
            End If
            Return dt
        End If
    End Function

    '' Display Properties
    Public Function GetDisplayPropertyWithUnitCategory() As DataTable

        ' table1 pairs each display property with its info row, and the LEFT JOIN to Properties
        ' keeps display properties whose PropertyID has no property row. For those rows, the
        ' property names and UnitCategory are null.
        Dim strSql As String = " Select table1.DisplayPropID ,table1.PropertyID,table1.DisplayName ,table1.InternalName ,isDesignProperty, Prefix , Suffix, ShowUnit ,PropIndex ,table2.PropertyDisplayName ,table2.PropertyInternalName ,UnitCategory  from "
        strSql += " (select DisplayPropertyInfo.DisplayPropID , DisplayPropertyInfo.PropertyID,InternalName,DisplayName,isDesignProperty ,Prefix ,Suffix ,ShowUnit ,PropIndex   from DisplayProperties , DisplayPropertyInfo  "
        strSql += " where DisplayProperties.PropertyID = DisplayPropertyInfo.DisplayPropID) table1 "
        strSql += " LEFT JOIN "
        strSql += " (Select PropertyID ,InternalName as PropertyInternalName ,DisplayName as PropertyDisplayName,UnitCategory  from properties) table2 "
        strSql += " on table1.PropertyID = table2.PropertyID "
        strSql += " order by table1.DisplayPropID "

        Return FillUsingAdapterAndReturnDataTable(strSql, "DisplayPropertyWithUnitCategory")

    End Function

    Public Function GetUnitCategorywithInternalNameForDisplayFormat(prop1 As String, prop2 As String, prop3 As String) As DataTable
        ' Each of the three names is trimmed and escaped. Rows come back only for names that
        ' exist, so blank or unknown names simply add nothing, and the row order is not set by the
        ' query.
        Dim str As String = "select unitcategory ,internalname from properties where internalname in  ('" & Replace(prop1.Trim, "'", "''") & "','" & Replace(prop2.Trim, "'", "''") & "','" & Replace(prop3.Trim, "'", "''") & "') "

        Return FillUsingAdapterAndReturnDataTable(str, "Property")
    End Function

    ''' <summary>
    ''' Returns the display property rows with the unit for each row's unit category. A unittype of
    ''' "1" selects imperial units; any other numeric value selects metric.
    ''' </summary>
    Public Function GetDisplayProperty(unittype As String) As DataTable

        If MiscFunctions.UseSQLLibrary Then
            Dim strSql As String = "select  table1.*, table2.unit from"
            strSql += " (SELECT DisplayPropID , DisplayPropertyInfo.PropertyID, isDesignProperty, Prefix , Suffix, Properties.UnitCategory  , ShowUnit , PropIndex ,DisplayName "
            strSql += " FROM DisplayPropertyInfo , Properties "
            strSql += " where DisplayPropertyInfo.PropertyID = Properties.PropertyID ) As table1 "
            strSql += " Left  Join "
            strSql += " (Select Unit.unit , UnitCategory.UnitCategoryID ,Properties.PropertyID "
            strSql += " From Properties, Unit, UnitCategory "

            If unittype = 1 Then
                strSql += " Where Unit.UnitId = Unitcategory.UnitIDImperial and "
            Else
                strSql += " Where Unit.UnitId = Unitcategory.UnitIDMetric and "
            End If
            strSql += " UnitCategory.UnitCategoryID = Properties.UnitCategory) As table2 "
            ' The LEFT JOIN keeps display properties whose property has no unit category, with a
            ' null unit.
            strSql += " on table1.PropertyID  = table2.PropertyID "
            strSql += " order by table1.DisplayPropID "


            Return FillUsingAdapterAndReturnDataTable(strSql, "DisplayPropertyInfo")
        Else
            Dim strSql As String = " SELECT DisplayPropID , DisplayPropertyInfo.PropertyID, isDesignProperty, Prefix , Suffix, Properties.UnitCategory  , ShowUnit , PropIndex ,DisplayName "
            strSql += " FROM DisplayPropertyInfo , Properties "
            strSql += " where DisplayPropertyInfo.PropertyID = Properties.PropertyID order by DisplayPropID "

            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(strSql, "DisplayPropertyInfo")
            ' The string unittype is converted to the enum here, so the non-SQL path must receive
            ' a numeric string, just as the comparison on the other path requires.
            Call AddUnitToDataTable(dt, CType(unittype, Utilities.EnumUnitType))
            Return dt
        End If

    End Function


    '' Design Properties
    Public Function GetDesignPropertyNew(unittype As String) As DataTable

        ' Both paths return the design properties sorted by DisplayName, with the data type
        ' display name, unit and unit category. DesignProperties.UnitCategory is exposed as
        ' UnitCategoryID so that the joined UnitCategory name can use the original column name.
        If MiscFunctions.UseSQLLibrary Then
            Dim strSql As String = "select table1.* , table2.unit , table2.UnitCategory from"
            strSql += " (SELECT  PropertyDataType.DisplayName as PropertyDisplayName , DesignProperties.PropertyID ,DesignProperties.DisplayName, DesignProperties.PropertyDataType, DesignProperties.UnitCategory as UnitCategoryID , DesignProperties.AllowEdit, DesignProperties.DisplayProperty,DesignProperties.ModelPropertyID,DesignProperties.SearchLimit,DesignProperties.SearchOperator "
            strSql += " from DesignProperties , PropertyDataType "
            strSql += " where DesignProperties.PropertyDataType  = PropertyDataType.PropertyTypeID  ) table1 "
            strSql += " Left  Join "
            strSql += " (SELECT DesignProperties.PropertyID , Unit.Unit  , UnitCategory.UnitCategory "
            strSql += " FROM Unit,  Unitcategory ,DesignProperties "
            If unittype = 1 Then
                strSql += " Where Unit.UnitId = Unitcategory.UnitIDImperial and "
            Else
                strSql += " Where Unit.UnitId = Unitcategory.UnitIDMetric and "
            End If
            strSql += " UnitCategory.UnitCategoryID = DesignProperties.UnitCategory) table2  "
            strSql += " on table1.PropertyID  = table2.PropertyID "
            strSql += " order by table1.DisplayName  "


            Return FillUsingAdapterAndReturnDataTable(strSql, "DesignPropertyInfo")
        Else
            Dim strSql As String = " SELECT  DesignProperties.PropertyID ,DesignProperties.DisplayName, DesignProperties.PropertyDataType, DesignProperties.UnitCategory as UnitCategoryID, DesignProperties.AllowEdit, DesignProperties.DisplayProperty,DesignProperties.ModelPropertyID,DesignProperties.SearchLimit,DesignProperties.SearchOperator "
            strSql += " from DesignProperties order by DisplayName "
            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(strSql, "DesignPropertyInfo")

            ' Without the SQL library, the data type display name and the unit columns are added
            ' after the fact by helpers rather than by joins.
            Call AddPropertyDisplayNameToDataTable(dt, "PropertyDisplayName")
            Call AddUnitCatergoryAndUnitToDataTable(dt, CType(unittype, Utilities.EnumUnitType))

            Return dt
        End If


    End Function


    ''' <summary>
    ''' The component type name is looked up by compID alone.
    ''' </summary>
    Public Function GetModelComponentTypeNew(ModelCodeID As Integer, compID As Integer) As String

        Dim strSql As String = "Select componenttype"
        strSql += " from ComponentTypes"
        strSql += " where ComponentTypeId=" & compID

        Return GetStringValueUsingCommandExecuteScalar(strSql)
    End Function
    Public Function GetLinkedSymbol() As DataTable

        ' Ordering by ModelCodeID keeps all the symbols of one model in adjacent rows.
        Dim strSql As String = "Select SymbolName, ModelCodeID From symbolComponentLink order by ModelCodeID "
        Return FillUsingAdapterAndReturnDataTable(strSql, "LinkedSumbols")
    End Function

    ''' <summary>
    ''' Inner joins across the five tables mean a document appears only when its description,
    ''' subfolder and main folder rows all exist. Rows are grouped by model through the ORDER BY.
    ''' </summary>
    Public Function GetAllLinkDocs() As DataTable
        Dim strSql As String = "Select ComponentDocuments.ModelCodeID, Document.DocumentID,FileName,Description,FolderName, FolderPath, isWebFolder"
        strSql += " From Document, DocumentDescription, ComponentDocuments, DocumentSubFolders, DocumentMainFolders "
        strSql += " Where DocumentDescription.DescriptionID = Document.DescriptionID And Document.DocumentID = ComponentDocuments.DocumentID "
        strSql += " and Document.SubFolderID = DocumentSubFolders.SubFolderID and DocumentSubFolders.FolderId = DocumentMainFolders.FolderID"
        strSql += " order by ComponentDocuments.ModelCodeId  "

        Return FillUsingAdapterAndReturnDataTable(strSql, "LinkedDocuments")
    End Function

    Public Function GetAllLinkAccessoryModelCodes() As DataTable
        ' ComponentAccessories.ModelCodeID is the owning model, while ModelCode is joined through
        ' AccessoryModelCodeID and so is the accessory's own code.
        Dim strSql As String = "Select ComponentAccessories.ModelCodeID, ModelCode from Components,ComponentAccessories "
        strSql += " Where  Components.ModelCodeID = ComponentAccessories.AccessoryModelCodeID Order by  ComponentAccessories.ModelCodeID "

        Return FillUsingAdapterAndReturnDataTable(strSql, "AccessoryData")
    End Function

    Public Function GetPropertyInternalAndDisplayNames() As DataTable
        ' Returns every property with no filter, as pairs of internal name and display name.
        Dim strSql As String = "Select InternalName, DisplayName From Properties"
        Return FillUsingAdapterAndReturnDataTable(strSql, "PropertyDisplayNames")
    End Function

End Class
