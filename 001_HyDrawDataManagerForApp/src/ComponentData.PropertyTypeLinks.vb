' Builds SQL text for the display-property, model-property and design-property link tables and
' hands it to shared helpers: TransactedCommandExicuteNonQuery for writes,
' FillUsingAdapterAndReturnDataTable for row sets and GetIntegerValueUsingCommandExecuteScalar for
' counts. Text values are quoted with AddQuotes or by doubling single quotes, and when
' UseSQLLibrary is set, user-visible text is sent as N-prefixed Unicode literals. Inserting a
' property link at a position first shifts the sort keys of later rows and then inserts. Deleting
' a display property removes its component-type links and info rows before the property row.
' Part-number searches build an IN list of linked model code IDs, filter it by manufacturer and
' component type, and can then add search property columns.
Partial Public Class ComponentData
    Implements IDisposable

    ''' <summary>
    ''' Inserts one DisplayPropertyInfo row, which ties a display property slot (DisplayPropID,
    ''' PropIndex) to a model or design property with its prefix, suffix and unit flag. Booleans go
    ''' through GetBooleanValue so each database gets its own literal form, and the helper's result
    ''' is returned unchanged.
    ''' </summary>
    Public Function AddDisplayPropertyInfo(ByVal displayPropID As Integer, ByVal PropertyID As Integer, ByVal isDesignProp As Boolean, ByVal Prefix As String, ByVal Suffix As String, ByVal ShowUnit As Boolean, ByVal PropIndex As Integer)
        Dim sSQL As String
        If UseSQLLibrary Then
            ' The N is concatenated directly in front of the AddQuotes output, so that output must
            ' begin with the opening quote for the Unicode literal to form.
            sSQL = "Insert Into DisplayPropertyInfo(DisplayPropID,PropertyID,isDesignProperty,Prefix,Suffix,ShowUnit,PropIndex) Values(" & displayPropID & "," & PropertyID & "," & GetBooleanValue(isDesignProp) & ",N" & AddQuotes(Prefix) & ",N" & AddQuotes(Suffix) & "," & GetBooleanValue(ShowUnit) & "," & PropIndex & ")"
        Else
            sSQL = "Insert Into DisplayPropertyInfo(DisplayPropID,PropertyID,isDesignProperty,Prefix,Suffix,ShowUnit,PropIndex) Values(" & displayPropID & "," & PropertyID & "," & GetBooleanValue(isDesignProp) & "," & AddQuotes(Prefix) & "," & AddQuotes(Suffix) & "," & GetBooleanValue(ShowUnit) & "," & PropIndex & ")"
        End If
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Passes oTrans to the helper so the insert runs inside a transaction the caller has already
    ''' opened. The SQL matches the overload below, so a change to one should be made in both.
    ''' </summary>
    Public Function AddDisplayProperty(ByVal Name As String, ByVal IntName As String, ByVal oTrans As OleDb.OleDbTransaction)
        Dim sSQL As String

        If UseSQLLibrary Then
            ' Only DisplayName gets the N prefix; InternalName is always sent as a plain literal.
            sSQL = "Insert Into DisplayProperties(InternalName,DisplayName) Values(" & AddQuotes(IntName) & ",N" & AddQuotes(Name) & ")"
        Else
            sSQL = "Insert Into DisplayProperties(InternalName,DisplayName) Values(" & AddQuotes(IntName) & "," & AddQuotes(Name) & ")"
        End If

        Return TransactedCommandExicuteNonQuery(sSQL, oTrans)
    End Function

    ''' <summary>
    ''' Same insert as the transacted overload, but it runs without a caller-supplied transaction.
    ''' </summary>
    Public Function AddDisplayProperty(ByVal Name As String, ByVal IntName As String)
        Dim sSQL As String
        If UseSQLLibrary Then
            sSQL = "Insert Into DisplayProperties(InternalName,DisplayName) Values(" & AddQuotes(IntName) & ",N" & AddQuotes(Name) & ")"
        Else
            sSQL = "Insert Into DisplayProperties(InternalName,DisplayName) Values(" & AddQuotes(IntName) & "," & AddQuotes(Name) & ")"
        End If

        Return TransactedCommandExicuteNonQuery(sSQL)

    End Function

    ''' <summary>
    ''' Renames a display property by PropertyID. InternalName is left untouched, so lookups by
    ''' internal name keep working after a rename.
    ''' </summary>
    Public Function UpdateDisplayProperty(ByVal Name As String, ByVal PropertyID As Integer)
        Dim sSQL As String
        If UseSQLLibrary Then
            sSQL = "Update DisplayProperties Set DisplayName =N" & AddQuotes(Name) & " where PropertyID =" & PropertyID & ""
        Else
            sSQL = "Update DisplayProperties Set DisplayName =" & AddQuotes(Name) & " where PropertyID =" & PropertyID & ""
        End If

        Return TransactedCommandExicuteNonQuery(sSQL)

    End Function


    ''' <summary>
    ''' Lists component types whose ComponentProperties rows reference PropertyID. The result table
    ''' is named the same as in the design-property variant, so callers cannot tell the two apart by
    ''' table name.
    ''' </summary>
    Public Function GetComponentsWithProperty(ByVal PropertyID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select ComponentTypeId FROM  ComponentProperties Where PropertyId= " & PropertyID

        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentsWithDesignProperty")

    End Function

    Public Function GetComponentsWithDesignProperty(ByVal DesignPropertyID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select ComponentTypeId FROM  ComponentDesignProperties Where PropertyId= " & DesignPropertyID

        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentsWithDesignProperty")

    End Function

    ''' <summary>
    ''' Any nonzero Count(*) means at least one link row exists for this component type and
    ''' property, so the method returns True.
    ''' </summary>
    Public Function IsDisplayPropertyLinkedToComponentType(ByVal comptypeID As Integer, ByVal PropertyID As Integer) As Boolean
        Dim sSQL As String

        sSQL = "Select Count(*) From ComponentDisplayProperties where  ComponentTypeID =" & comptypeID & " and PropertyID = " & PropertyID

        Dim count As Integer = GetIntegerValueUsingCommandExecuteScalar(sSQL)
        If count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns every column and row of ComponentDisplayProperties, unfiltered.
    ''' </summary>
    Public Function GetComponentDisplayPropertiesNew() As DataTable
        Dim sSQL As String

        sSQL = "Select * From ComponentDisplayProperties"

        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentDisplayProperties")

    End Function

    ''' <summary>
    ''' Finds the row by DisplayPropID plus PropIndex, so the index itself can't be changed here; to
    ''' move a part, delete it and insert it again. Quotes are doubled inline instead of through
    ''' AddQuotes, e.g. Prefix O'Ring becomes 'O''Ring'.
    ''' </summary>
    Public Function UpdateDisplayPropertyInfo(ByVal displayPropID As Integer, ByVal PropertyID As Integer, ByVal isDesignProp As Boolean, ByVal Prefix As String, ByVal Suffix As String, ByVal ShowUnit As Boolean, ByVal PropIndex As Integer)
        Dim sSQL As String
        If UseSQLLibrary Then
            sSQL = "Update DisplayPropertyInfo Set PropertyID = " & PropertyID & ",isDesignProperty =" & GetBooleanValue(isDesignProp) & ",Prefix =N'" & Replace(Prefix, "'", "''") & "',Suffix =N'" & Replace(Suffix, "'", "''") & "',ShowUnit =" & GetBooleanValue(ShowUnit) & " where DisplayPropID = " & displayPropID & " and PropIndex =" & PropIndex
        Else
            sSQL = "Update DisplayPropertyInfo Set PropertyID = " & PropertyID & ",isDesignProperty =" & GetBooleanValue(isDesignProp) & ",Prefix ='" & Replace(Prefix, "'", "''") & "',Suffix ='" & Replace(Suffix, "'", "''") & "',ShowUnit =" & GetBooleanValue(ShowUnit) & " where DisplayPropID = " & displayPropID & " and PropIndex =" & PropIndex
        End If

        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Looks up the ID by name, and any ID not above zero counts as not found: the method returns
    ''' False and changes nothing in the database.
    ''' </summary>
    Public Function DeleteDisplayProperty(ByVal PropName As String) As Boolean
        Dim iPropertyID As Integer = GetDisplayPropertyID(PropName)
        If iPropertyID > 0 Then
            ' Dependent rows go first, links and then info rows, before the DisplayProperties row
            ' is deleted. Their return values are ignored, so the method's result reflects only
            ' the final delete.
            DeleteDisplayPropertyCompTypelink(iPropertyID)
            ' Passes the property's PropertyID as DisplayPropID, which removes every info row of
            ' this display property across all indexes.
            DeleteDisplayPropertyInfo(iPropertyID)
            Dim sSQL As String = "Delete From DisplayProperties where PropertyID = " & iPropertyID

            Return TransactedCommandExicuteNonQuery(sSQL)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes a single part, identified by its PropIndex. The overload below clears every part of
    ''' the display property.
    ''' </summary>
    Public Function DeleteDisplayPropertyInfo(ByVal DisplayPropID As Integer, ByVal PropertyIndex As Integer) As Boolean
        Dim sSQL As String = "Delete From DisplayPropertyInfo where DisplayPropID = " & DisplayPropID & " and PropIndex =" & PropertyIndex
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function
    Public Function DeleteDisplayPropertyInfo(ByVal DisplayPropID As Integer) As Boolean
        Dim sSQL As String = "Delete From DisplayPropertyInfo where DisplayPropID = " & DisplayPropID
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Reads the query's scalar result as an integer and treats any nonzero value as proof that the
    ''' slot exists.
    ''' </summary>
    Public Function DisplayPropertyInfoExist(ByVal DisplayPropID As Integer, ByVal PropertyIndex As Integer) As Boolean
        Dim sSQL As String

        sSQL = "Select * From DisplayPropertyInfo where DisplayPropID = " & DisplayPropID & " and PropIndex =" & PropertyIndex

        Dim count As Integer = GetIntegerValueUsingCommandExecuteScalar(sSQL)
        If count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sorting by PropIndex hands callers the parts in the order they are shown.
    ''' </summary>
    Public Function GetDisplayPropertyInfo(ByVal displayPropID As Integer) As DataTable
        Dim sSQL As String

        sSQL = "Select * From DisplayPropertyInfo where DisplayPropID = " & displayPropID & " order by PropIndex"

        Return FillUsingAdapterAndReturnDataTable(sSQL, "DisplayPropertyInfo")

    End Function

    ''' <summary>
    ''' Places a model-property link in a component type's ordering. With BelowPropertyID 0 it
    ''' appends after the current maximum key. Otherwise it takes BelowPropertyID's key, moves every
    ''' later row up by one and inserts at key+1. Example: keys 1,2,3 and BelowPropertyID at key 2
    ''' make the old 3 become 4, and the new row gets 3.
    ''' </summary>
    Public Function InsertModelPropertyLinktoComponentType(ByVal compTypeID As Integer, ByVal propertyID As Integer, ByVal BelowPropertyID As Integer) As Boolean
        Dim sSQL As String
        Dim SortKey As Integer
        If BelowPropertyID = 0 Then
            ' The new row receives this value plus one at the insert below, so it lands last.
            SortKey = GetMaxSortKey(compTypeID)
        Else
            SortKey = GetModelPropertySortKey(compTypeID, BelowPropertyID)
            Dim ModelPropertiesBelowSortKey As DataTable = GetModelPropertiesBelowSortKey(compTypeID, SortKey)
            ' The shift must come before the insert. The insert's key (SortKey+1) is above
            ' SortKey, so inserting first would let this loop shift the new row as well. Each
            ' update is a separate statement.
            For Each row As DataRow In ModelPropertiesBelowSortKey.Rows
                Dim rowPropertyID As Integer = row("PropertyID")
                Dim SortKey1 As Integer = row("SortKey")
                UpdateModelPropertySortKey(compTypeID, rowPropertyID, SortKey1 + 1)
            Next
        End If
        ' In VB, + binds tighter than &, so SortKey + 1 is added as a number before it is
        ' concatenated.
        sSQL = "Insert Into ComponentProperties(ComponentTypeId,PropertyID,SortKey) Values(" & compTypeID & "," & propertyID & "," & SortKey + 1 & ")"
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Uses strictly greater than, so the row with the given key, the one being inserted below,
    ''' keeps its position.
    ''' </summary>
    Public Function GetModelPropertiesBelowSortKey(ByVal compTypeID As Integer, ByVal sortKey As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select PropertyID, SortKey  from ComponentProperties Where SortKey >" & sortKey & " and ComponentTypeID =" & compTypeID
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ModelProperties")
    End Function

    ''' <summary>
    ''' Same placement scheme as the model-property version, applied to ComponentDesignProperties
    ''' with the design sort-key helpers.
    ''' </summary>
    Public Function InsertDesignPropertyLinktoComponentType(ByVal compTypeID As Integer, ByVal propertyID As Integer, ByVal BelowPropertyID As Integer) As Boolean
        Dim sSQL As String
        Dim SortKey As Integer
        If BelowPropertyID = 0 Then
            SortKey = GetMaxDesignPropertySortKey(compTypeID)
        Else
            SortKey = GetDesignPropertySortKey(compTypeID, BelowPropertyID)
            Dim DesignPropertiesBelowSortKey As DataTable = GetDesignPropertiesBelowSortKey(compTypeID, SortKey)
            For Each row As DataRow In DesignPropertiesBelowSortKey.Rows
                Dim rowPropertyID As Integer = row("PropertyID")
                Dim SortKey1 As Integer = row("SortKey")
                UpdateDesignPropertySortKey(compTypeID, rowPropertyID, SortKey1 + 1)
            Next
        End If
        sSQL = "Insert Into ComponentDesignProperties(ComponentTypeId,PropertyID,SortKey) Values(" & compTypeID & "," & propertyID & "," & SortKey + 1 & ")"
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' The result table is named ModelProperties here too, so callers should read the columns and
    ''' not the table name.
    ''' </summary>
    Public Function GetDesignPropertiesBelowSortKey(ByVal compTypeID As Integer, ByVal sortKey As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select PropertyID, SortKey from ComponentDesignProperties Where SortKey >" & sortKey & " and ComponentTypeID =" & compTypeID
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ModelProperties")
    End Function


    ''' <summary>
    ''' Lists the component types of the application with the given subsystem flag that have no
    ''' ComponentProperties row for PropertyID, sorted by name through a NOT IN subquery.
    ''' </summary>
    Public Function GetComponentTypesNotLinkedToModelPropertyWithSubSystem(ByVal applicationID As Integer, ByVal PropertyID As Integer, ByVal IsSubsystems As Boolean) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes where ApplicationID = " & applicationID & " and IsSubsystems =" & GetBooleanValue(IsSubsystems)
        sSQL = sSQL & " and ComponentTypeID NOT IN (Select ComponentTypeID from ComponentProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function

    ''' <summary>
    ''' Same as the subsystem version but without the IsSubsystems filter, so both kinds of
    ''' component type are returned.
    ''' </summary>
    Public Function GetComponentTypesNotLinkedToModelProperty(ByVal applicationID As Integer, ByVal PropertyID As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes where ApplicationID = " & applicationID
        sSQL = sSQL & " and ComponentTypeID NOT IN (Select ComponentTypeID from ComponentProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function

    ''' <summary>
    ''' The inverse of the NOT IN query: only types of this application and subsystem flag that
    ''' already link to PropertyID.
    ''' </summary>
    Public Function GetComponentTypesLinkedToModelPropertyWithSubsystem(ByVal applicationID As Integer, ByVal PropertyID As Integer, ByVal IsSubSystem As Boolean) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes where ApplicationID = " & applicationID & " and IsSubsystems =" & GetBooleanValue(IsSubSystem)
        sSQL = sSQL & " and ComponentTypeID  IN (Select ComponentTypeID from ComponentProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function
    ''' <summary>
    ''' Linked types for the application, with no subsystem filter.
    ''' </summary>
    Public Function GetComponentTypesLinkedToModelProperty(ByVal applicationID As Integer, ByVal PropertyID As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes where ApplicationID = " & applicationID
        sSQL = sSQL & " and ComponentTypeID  IN (Select ComponentTypeID from ComponentProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function

    ''' <summary>
    ''' Adds a HasSymbol filter to the unlinked query, so callers can narrow the results to types
    ''' with or without symbols.
    ''' </summary>
    Public Function GetComponentTypesNotLinkedToModelPropertyWithSubsystemHasSymbol(ByVal applicationID As Integer, ByVal PropertyID As Integer, ByVal IsSubSystem As Boolean, ByVal HasSymbol As Boolean) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes where ApplicationID = " & applicationID & " and IsSubsystems =" & GetBooleanValue(IsSubSystem) & " and HasSymbol =" & GetBooleanValue(HasSymbol)
        sSQL = sSQL & " and ComponentTypeID NOT IN (Select ComponentTypeID from ComponentProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function


    ''' <summary>
    ''' The linked counterpart, filtered by both subsystem and symbol flags.
    ''' </summary>
    Public Function GetComponentTypesLinkedToModelPropertyWithSubsystemHasSymbol(ByVal applicationID As Integer, ByVal PropertyID As Integer, ByVal IsSubSystem As Boolean, ByVal HasSymbol As Boolean) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes where ApplicationID = " & applicationID & " and IsSubsystems =" & GetBooleanValue(IsSubSystem) & " and HasSymbol =" & GetBooleanValue(HasSymbol)
        sSQL = sSQL & " and ComponentTypeID  IN (Select ComponentTypeID from ComponentProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function
    ''' <summary>
    ''' The design-property queries always add HasSymbol = true, so component types without a symbol
    ''' never appear in them, linked or not.
    ''' </summary>
    Public Function GetComponentTypesLinkedToDesignPropertyWithSubSystem(ByVal applicationID As Integer, ByVal PropertyID As Integer, ByVal IsSubSystem As Boolean) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes  Where HasSymbol = " & GetBooleanValue(True) & " and ApplicationID = " & applicationID & " and IsSubsystems =" & GetBooleanValue(IsSubSystem)
        sSQL = sSQL & " and ComponentTypeID IN (Select ComponentTypeID from ComponentDesignProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function
    ''' <summary>
    ''' Linked symbol-bearing types for the application, whatever their subsystem flag.
    ''' </summary>
    Public Function GetComponentTypesLinkedToDesignProperty(ByVal applicationID As Integer, ByVal PropertyID As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes  Where HasSymbol = " & GetBooleanValue(True) & " and ApplicationID = " & applicationID
        sSQL = sSQL & " and ComponentTypeID IN (Select ComponentTypeID from ComponentDesignProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function

    ''' <summary>
    ''' Symbol-bearing types of the application and subsystem flag that lack a
    ''' ComponentDesignProperties row for PropertyID.
    ''' </summary>
    Public Function GetComponentTypesNotLinkedToDesignPropertyWithSubSystem(ByVal applicationID As Integer, ByVal PropertyID As Integer, ByVal IsSubsystems As Boolean) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes  Where HasSymbol = " & GetBooleanValue(True) & " and ApplicationID = " & applicationID & " and IsSubsystems =" & GetBooleanValue(IsSubsystems)
        sSQL = sSQL & " and ComponentTypeID NOT IN (Select ComponentTypeID from ComponentDesignProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function

    ''' <summary>
    ''' Unlinked symbol-bearing types for the application, with no subsystem filter.
    ''' </summary>
    Public Function GetComponentTypesNotLinkedToDesignProperty(ByVal applicationID As Integer, ByVal PropertyID As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select ComponentTypes.ComponentTypeID, ComponentTypes.ComponentType from ComponentTypes  Where HasSymbol = " & GetBooleanValue(True) & " and ApplicationID = " & applicationID
        sSQL = sSQL & " and ComponentTypeID NOT IN (Select ComponentTypeID from ComponentDesignProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentTypes")
    End Function


    ''' <summary>
    ''' Counts across every application, since there is no ApplicationID filter, unlike the list
    ''' queries above.
    ''' </summary>
    Public Function ComponentTypesNotLinkedToModelPropertyCount(ByVal PropertyID As Integer) As Integer
        Dim sSQL As String
        sSQL = "Select Count(*) from ComponentTypes where ComponentTypeID NOT IN"
        sSQL = sSQL & " (Select ComponentTypeID from ComponentProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) "
        Return GetIntegerValueUsingCommandExecuteScalar(sSQL)
    End Function

    ''' <summary>
    ''' Counts only symbol-bearing types, matching the design-property lists, again across all
    ''' applications.
    ''' </summary>
    Public Function ComponentTypesNotLinkedToDesignPropertyCount(ByVal PropertyID As Integer) As Integer
        Dim sSQL As String
        sSQL = "Select Count(*) from ComponentTypes where  HasSymbol = " & GetBooleanValue(True) & " and ComponentTypeID NOT IN"
        sSQL = sSQL & " (Select ComponentTypeID from ComponentDesignProperties where PropertyID = " & PropertyID
        sSQL = sSQL & " ) "
        Return GetIntegerValueUsingCommandExecuteScalar(sSQL)
    End Function
    ''' <summary>
    ''' Returns every component type of every application, with its HasSymbol flag, ordered by name.
    ''' </summary>
    Public Function GetAllComponentType() As DataTable
        Dim sSQL As String

        sSQL = "Select ComponentTypeID,ComponentType,HasSymbol From ComponentTypes"
        sSQL = sSQL & " order by ComponentType"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "ComponentType")
    End Function

    ''' <summary>
    ''' Returns distinct SymbolName and LibraryID pairs for model codes that have a part-number row
    ''' exactly equal to PartNumber. Single quotes are doubled so names such as A'1 still match.
    ''' </summary>
    Public Function GetSymbolNamesFromPartNumber(ByVal PartNumber As String) As DataTable
        Dim sSQL As String
        sSQL = "Select Distinct SymbolName, LibraryID From symbolComponentLink "
        sSQL = sSQL & " Where ModelCodeId IN(Select ModelCodeID From ComponentPartNumber "
        sSQL = sSQL & " Where ComponentPartNumber.PartNumber = '" & Replace(PartNumber, "'", "''") & "')"
        Return FillUsingAdapterAndReturnDataTable(sSQL, "SymbolName")

    End Function


    ''' <summary>
    ''' Wraps the single manufacturer in a one-element array. A blank value therefore adds no
    ''' manufacturer filter in the array overload.
    ''' </summary>
    Public Function GetModelsLinkedByPartNumber(ByVal ComponentTypeId As Integer, ByVal manufacturer As String, ByVal PartNumber As String, SearchCriteria As String(), ApplicationID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType, SearchCondition As String()) As DataTable

        Return GetModelsLinkedByPartNumber(ComponentTypeId, {manufacturer}, PartNumber, SearchCriteria, ApplicationID, UnitType, SearchCondition)
    End Function

    ''' <summary>
    ''' Builds a join of Components and manufacturer limited to model codes linked to PartNumber. It
    ''' then filters by manufacturer and component type, fills the table and optionally adds search
    ''' property columns before returning.
    ''' </summary>
    Public Function GetModelsLinkedByPartNumber(ByVal ComponentTypeId As Integer, ByVal manufacturers As String(), ByVal PartNumber As String, SearchCriteria As String(), ApplicationID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType, SearchCondition As String()) As DataTable
        Dim sWhere As String = String.Empty
        Dim sSQL As String
        Dim dtComponentData As DataTable
        sSQL = "SELECT ModelCodeID, ModelCode, Manufacturer, Description,ComponentTypeId"
        sSQL = sSQL & " FROM Components, manufacturer"
        sSQL = sSQL & " WHERE Manufacturer.ManufacturerID = Components.ManufacturerID "

        ' The model-code condition is always written, so a search never falls back to every
        ' component.
        sWhere = sWhere & " and ModelCodeID IN ("
        Dim dtCompnostInsymbolComponentLink As DataTable = GetLinkedModelCodeIDByPartNumber(PartNumber)

        ' Joins the first column of each linked row with commas. For example, IDs 5 and 9 give "
        ' and ModelCodeID IN (5,9)".
        For K = 0 To dtCompnostInsymbolComponentLink.Rows.Count - 1
            If K = 0 Then
                sWhere = sWhere & dtCompnostInsymbolComponentLink.Rows(K)(0)
            Else
                sWhere = sWhere & "," & dtCompnostInsymbolComponentLink.Rows(K)(0)
            End If
        Next
        ' With no linked IDs, IN (NULL) keeps the SQL valid and matches no rows, because comparing
        ' with NULL is never true.
        If dtCompnostInsymbolComponentLink.Rows.Count = 0 Then
            sWhere = sWhere & "NULL"
        End If
        sWhere = sWhere & ")"

        ' With one name, a blank or whitespace-only value means any manufacturer. With several,
        ' each name is quoted and its quotes doubled, e.g. {"A","B'C"} gives IN ('A','B''C'). An
        ' empty array adds nothing. This filter is appended to sSQL before sWhere, so it comes
        ' ahead of the model-code condition.
        If manufacturers.Length = 1 Then
            If manufacturers(0).Trim <> String.Empty Then
                sSQL = sSQL & " and manufacturer.Manufacturer='" & manufacturers(0).Replace("'", "''") & "'"
            End If
        ElseIf manufacturers.Length > 1 Then
            sSQL = sSQL & " and manufacturer.Manufacturer IN ('" & manufacturers(0).Replace("'", "''") & "'"
            For K = 1 To manufacturers.Length - 1
                sSQL = sSQL & ",'" & manufacturers(K).Replace("'", "''") & "'"
            Next
            sSQL = sSQL & ")"
        End If

        ' A nonzero ComponentTypeId restricts the results to that type; otherwise the type list
        ' comes from GetComponentType for the application.
        If ComponentTypeId <> 0 Then
            sWhere = sWhere & " and ComponentTypeId = " & ComponentTypeId
        Else
            sWhere = sWhere & " and ComponentTypeId IN (" & ComponentTypeId
            Dim dt As DataTable = GetComponentType(ApplicationID)
            For i = 0 To dt.Rows.Count - 1
                If i = 0 Then
                    sWhere = sWhere & dt.Rows(i).Item(0)
                Else
                    sWhere = sWhere & "," & dt.Rows(i).Item(0)
                End If
            Next
            sWhere = sWhere & ")"
        End If

        If sWhere <> String.Empty Then
            sSQL = sSQL + sWhere
        End If

        ' A Nothing result from the fill is passed straight back to the caller without further
        ' processing.
        dtComponentData = FillUsingAdapterAndReturnDataTable(sSQL, "ComponentData")
        If dtComponentData Is Nothing Then Return Nothing
        ' Search property columns are added only when criteria are supplied. PartNumber is
        ' forwarded along with the unit type and conditions.
        If SearchCriteria IsNot Nothing Then
            AddSearchProperties(dtComponentData, SearchCriteria, UnitType, SearchCondition, True, PartNumber)
        End If
        ' ModelCodeID, first in the select list, is removed only after AddSearchProperties has
        ' run, so callers receive ModelCode as the first column.
        dtComponentData.Columns.RemoveAt(0)
        Return dtComponentData
    End Function
    ''' <summary>
    ''' compTypeId arrives as text and is converted with CInt, so a non-numeric value raises an
    ''' exception before any query runs. Filtering is skipped when no rows come back.
    ''' </summary>
    Public Function GetLinkedCompDataForApplicatoionByPartNumber(ByVal compTypeId As String, ByVal manufacturer As String, ByVal PartNumber As String, symbolName As String, libraryID As Integer, SearchCriteria As String(), SearchCondtion As String(), UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        Dim dt As DataTable = GetLinkedCompDataByPartNumber(CInt(compTypeId), manufacturer, PartNumber, symbolName, libraryID, UnitType)
        If dt.Rows.Count > 0 Then
            FilterSearchResults(dt, SearchCriteria, SearchCondtion, PartNumber)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Multi-manufacturer version of the method above. It fetches the linked data and filters it by
    ''' the search criteria only when rows exist.
    ''' </summary>
    Public Function GetLinkedCompDataForApplicatoionByPartNumber(ByVal compTypeId As String, ByVal manufacturers As String(), ByVal PartNumber As String, symbolName As String, libraryID As Integer, SearchCriteria As String(), SearchCondtion As String(), UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        Dim dt As DataTable = GetLinkedCompDataByPartNumber(CInt(compTypeId), manufacturers, PartNumber, symbolName, libraryID, UnitType)
        If dt.Rows.Count > 0 Then
            FilterSearchResults(dt, SearchCriteria, SearchCondtion, PartNumber)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Wraps the single manufacturer in an array and delegates to the array overload, so both paths
    ''' share one query.
    ''' </summary>
    Public Function GetLinkedCompDataByPartNumber(ByVal compTypeId As Integer, ByVal manufacturer As String, ByVal PartNumber As String, symbolName As String, libraryID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        Return GetLinkedCompDataByPartNumber(compTypeId, {manufacturer}, PartNumber, symbolName, libraryID, UnitType)
    End Function
End Class
