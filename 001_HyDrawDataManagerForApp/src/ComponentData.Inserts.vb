' Adds rows and schema objects to the component library database through one partial class. Most
' methods build SQL text with single quotes doubled, then run it through
' TransactedCommandExicuteNonQuery. When UseSQLLibrary is set, text literals get an N prefix.
' Several insert helpers first check whether the row exists and report an existing row as success.
' Component data is written in two passes: every property value is length-checked first, then the
' Components row is inserted, its model code ID is read back, and each other property is written
' through the update helpers. Property creation methods run their statements on one
' OleDbTransaction opened on oConn and commit only when the required statements succeed.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Drawing
Imports System.ComponentModel
Imports HyDrawSystem


Partial Public Class ComponentData
    Implements IDisposable

    ''' <summary>
    ''' An existing description returns True without an insert, so repeated calls for one category
    ''' are harmless. Quotes are doubled, so Pump's is stored as 'Pump''s'.
    ''' </summary>
    Public Function AddDocsDescription(ByVal CategoryName As String) As Boolean
        If IsDocDescriptionExists(CategoryName) = False Then
            Dim sSQL As String
            sSQL = "Insert Into DocumentDescription(Description) Values('" & Replace(CategoryName, "'", "''") & "')"
            Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' There is no duplicate check here. The symbol name goes through AddQuotes, and both IDs are
    ''' concatenated as plain numbers.
    ''' </summary>
    Public Function LinkComponentToSymbol(ByVal symbolname As String, ByVal modelCodeID As Integer, ByVal LibraryID As Integer) As Boolean
        Dim sSQL As String = "Insert Into SymbolComponentLink(SymbolName,ModelCodeID,LibraryId) Values(" & _
                                        AddQuotes(symbolname) & "," & modelCodeID & "," & LibraryID & ")"
        Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
    End Function
    ''' <summary>
    ''' SortKey orders the property within the type. InsertComponentType reserves 0 to 3 for the
    ''' four mandatory properties.
    ''' </summary>
    Public Function LinkPropertytoComponentType(ByVal compTypeID As Integer, ByVal propertyID As Integer, ByVal SortKey As Integer) As Boolean
        Dim sSQL As String = "Insert Into ComponentProperties(ComponentTypeId,PropertyID,SortKey) Values(" & _
                             compTypeID & "," & propertyID & "," & SortKey & ")"
        Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
    End Function
    ''' <summary>
    ''' This mirrors LinkPropertytoComponentType but writes to ComponentDesignProperties, so design
    ''' properties keep their own ordering.
    ''' </summary>
    Public Function LinkDesignPropertytoComponentType(ByVal compTypeID As Integer, ByVal propertyID As Integer, ByVal SortKey As Integer) As Boolean
        Dim sSQL As String = "Insert Into ComponentDesignProperties(ComponentTypeId,PropertyID,SortKey) Values(" & _
                             compTypeID & "," & propertyID & "," & SortKey & ")"
        Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
    End Function

    ''' <summary>
    ''' Inserts the type row, then links every mandatory property to it. It returns True once the
    ''' type row is written, because the results of the link calls are not checked.
    ''' </summary>
    Public Function InsertComponentType(ByVal compType As String, ByVal compGroupID As Integer, ByVal compCode As String, ByVal hasSymbol As Boolean, ByVal ApplicationId As Integer, ByVal IsSubSystem As Boolean) As Boolean
        Dim sSQL As String
        sSQL = "INSERT INTO ComponentTypes (ComponentType,ComponentCode,HasSymbol,ApplicationID,ComponentTypeGroupID,IsSubSystems) Values('" & Replace(compType, "'", "''") & "','" & Replace(compCode, "'", "''") & "'," & MiscFunctions.GetBooleanValue(hasSymbol) & "," & ApplicationId & ", " & compGroupID & ", " & GetBooleanValue(IsSubSystem) & ")"
        If (TransactedCommandExicuteNonQuery(sSQL, "", 0, 0) = True) Then
            ' The insert returns no key, so the new ID is read back by type name and application
            ' ID.
            Dim compTypeID As Integer = GetCompTypeIDFromCompType(compType, ApplicationId)
            Dim propDt As DataTable = GetMandatoryProperties()
            ' Keys 0 to 3 are fixed for ModelCode, BaseModel, Manufacturer and Description, so
            ' other properties count up from 4. Example: ModelCode, Weight, Description, Color get
            ' 0, 4, 3, 5.
            Dim sortKey As Integer = 4
            For inx As Integer = 0 To propDt.Rows.Count - 1
                ' Column 1 of the mandatory-property table holds the name being compared, and
                ' column 0 holds the property ID passed to the link.
                If propDt.Rows(inx).Item(1).ToString = "ModelCode" Then
                    LinkPropertytoComponentType(compTypeID, propDt.Rows(inx).Item(0), 0)
                ElseIf propDt.Rows(inx).Item(1).ToString = "BaseModel" Then
                    LinkPropertytoComponentType(compTypeID, propDt.Rows(inx).Item(0), 1)
                ElseIf propDt.Rows(inx).Item(1).ToString = "Manufacturer" Then
                    LinkPropertytoComponentType(compTypeID, propDt.Rows(inx).Item(0), 2)
                ElseIf propDt.Rows(inx).Item(1).ToString = "Description" Then

                    LinkPropertytoComponentType(compTypeID, propDt.Rows(inx).Item(0), 3)
                Else
                    LinkPropertytoComponentType(compTypeID, propDt.Rows(inx).Item(0), sortKey)
                    sortKey = sortKey + 1
                End If

            Next
            Return True
        Else
            Return False
        End If

    End Function
    Public Function InsertCompData(ByVal oCompData As HyDrawSystem.Properties, ByVal compTypeID As Integer, ByVal ApplicationID As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType, Optional ByVal HyDrawCall As Boolean = False) As Boolean
        Dim oOrigProperty As HyDrawSystem.PropertySpec

        ' ModelCode, Manufacturer and Description are read outside any Try. BaseModel is read
        ' inside one, so if that read fails, baseMdCd is left as an empty string.
        Dim mdCd As String = oCompData.Item("ModelCode").Value
        Dim manufaturer As String = oCompData.Item("Manufacturer").Value
        Dim baseMdCd As String = String.Empty


        Dim description As String = oCompData.Item("Description").Value
        Dim sSQL As String
        ' mdCd stays unescaped for the model code lookup after the insert, while ModelCD is the
        ' quote-doubled form used only inside the SQL text.
        Dim ModelCD As String = mdCd.Replace("'", "''")
        Dim descp As String = description.Replace("'", "''")
        Try
            baseMdCd = oCompData.Item("BaseModel").Value
            baseMdCd = baseMdCd.Replace("'", "''")
        Catch ex As Exception

        End Try
        Dim modelCodeID As Integer
        Dim manufacturerID As Integer
        ' Components stores a manufacturer ID rather than the name, so the name is resolved to an
        ' ID before the statement is built.
        manufacturerID = GetMasterPropertyID("Manufacturer", "Manufacturer", manufaturer, "", 0, 0)


        ' The N prefix marks the literals as Unicode on the SQL library path. Otherwise the two
        ' statements are identical.
        If UseSQLLibrary = True Then
            sSQL = "Insert into Components (ModelCode,ManufacturerID,Description,ComponentTypeID,BaseModel,ApplicationID) Values(N'" & ModelCD & "' ," & manufacturerID & ",N'" & descp & "'," & compTypeID & ",N'" & baseMdCd & "'," & ApplicationID & ")"
        Else
            sSQL = "Insert into Components (ModelCode,ManufacturerID,Description,ComponentTypeID,BaseModel,ApplicationID) Values('" & ModelCD & "' ," & manufacturerID & ",'" & descp & "'," & compTypeID & ",'" & baseMdCd & "'," & ApplicationID & ")"
        End If


        ' First pass: every value is checked before anything is written, so one over-long value
        ' stops the call with no Components row inserted.
        Dim sPropVal As String = String.Empty
        Try
            Dim dtProperties As DataTable = GetPropertyandPropertydatatype()
            For i As Integer = 0 To oCompData.PropertyCount - 1
                oOrigProperty = oCompData.Item(i)
                'InternalName 
                sPropVal = oCompData.Item(i).InternalName.ToUpper.ToString
                ' These four names are columns of Components itself. Their width is read from that
                ' table's schema, with 255 as the fallback.
                Dim isMandatory As Boolean = (sPropVal = "MODELCODE" OrElse sPropVal = "MANUFACTURER" OrElse sPropVal = "DESCRIPTION") OrElse sPropVal = "BASEMODEL"

                Dim maxLength As Integer
                If isMandatory Then
                    maxLength = GetMandatoryFieldSize("Components", sPropVal, 255)
                Else
                    ' sPropVal is upper-cased, but DataTable.Select compares strings
                    ' case-insensitively unless the table's CaseSensitive is set, so it still
                    ' matches the stored InternalName.
                    Dim r As DataRow() = dtProperties.Select(String.Format("InternalName='{0}'", sPropVal))
                    If r.Length > 0 Then
                        maxLength = GetNonMandatoryFieldSize(r, oOrigProperty.Datatype)
                    Else
                        ' A property with no Properties row gets a fixed limit of 100 characters.
                        maxLength = 100
                    End If
                End If

                'Check property values
                If Not CheckPropertyValues(oOrigProperty.InternalName, oOrigProperty.Value, oOrigProperty.Name, oOrigProperty.Datatype, maxLength) Then
                    Return False
                End If
            Next

            'Insert Components
            If Not TransactedCommandExicuteNonQuery(sSQL, "", 0, 0) Then Return False

            ' The new row's ID is looked up by the unescaped model code, and every later property
            ' write is keyed by it.
            modelCodeID = getModelCodeIDbyModelCode(mdCd)

            ' Second pass: the four mandatory properties are skipped because the Components insert
            ' already stored them.
            For i As Integer = 0 To oCompData.PropertyCount - 1
                oOrigProperty = oCompData.Item(i)
                'InternalName 
                sPropVal = oCompData.Item(i).InternalName.ToUpper
                If Not ((sPropVal = "MODELCODE" OrElse sPropVal = "MANUFACTURER" OrElse sPropVal = "DESCRIPTION") OrElse sPropVal = "BASEMODEL") Then

                    ' Number and Currency values are rewritten in the caller's property object
                    ' itself, not in a copy.
                    If HyDrawCall = True Then
                        If oCompData.Item(i).Datatype = PropertySpec.EnumDataType.Number Or oCompData.Item(i).Datatype = PropertySpec.EnumDataType.Currency Then
                            oCompData.Item(i).Value = ConvertCommaDecimalToDot(oCompData.Item(i).Value)
                        End If
                    End If
                    ' A property with a Properties row goes through UpdatePropertyValueNew, and a
                    ' False result aborts with False. A property without one goes through
                    ' UpdatePropertyValue, whose result is ignored.
                    Dim r As DataRow() = dtProperties.Select(String.Format("InternalName='{0}'", sPropVal))
                    If r.Length > 0 Then
                        If UpdatePropertyValueNew(r, sPropVal, modelCodeID, oOrigProperty.Value, oOrigProperty) = False Then
                            Return False
                        End If
                    Else
                        UpdatePropertyValue(sPropVal, modelCodeID, oOrigProperty.Value)
                    End If
                End If

            Next
        Catch ex As Exception
            ' Any exception in either pass, including one from a property whose value is Nothing,
            ' ends the call with False.
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns the CHARACTER_MAXIMUM_LENGTH of the first schema row. An empty or Nothing table
    ''' gives defaultSize, and so does a DBNull width, because Convert.ToInt32 throws on DBNull and
    ''' the Catch returns defaultSize.
    ''' </summary>
    Private Function GetMandatoryFieldSize(ByVal tableName As String, ByVal fieldName As String, ByVal defaultSize As Integer) As Integer
        Try
            Dim dt As DataTable = GetComponentsLength(tableName, fieldName)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return Convert.ToInt32(dt.Rows(0)("CHARACTER_MAXIMUM_LENGTH"))
            End If
        Catch ex As Exception
            Return defaultSize
        End Try
        Return defaultSize
    End Function

    ''' <summary>
    ''' Gives the length limit for a non-mandatory value. Text is read from the schema, Currency
    ''' is fixed at 15, and every other type gets 0.
    ''' </summary>
    Private Function GetNonMandatoryFieldSize(r As DataRow(), ByVal dataType As Integer) As Integer
        Try
            ' The four values come from a row of GetPropertyandPropertydatatype. A DBNull
            ' UseMasterList makes Convert.ToBoolean throw, which lands in the Catch and returns 0.
            Dim nonMandatoryInternalName As String = r(0)("LinkedTableName").ToString()
            Dim nonMandatoryFieldName As String = r(0)("InternalFieldName").ToString()
            Dim tableName As String = r(0)("TableName").ToString()
            Dim useMasterList As Boolean = Convert.ToBoolean(r(0)("UseMasterList"))
            If dataType = EnumPropertyDataType.Text Then
                Dim dtComponentTableLength As DataTable

                ' Text fields
                If useMasterList = True Then
                    ' For tables with master lists, size comes from master table using tableName
                    dtComponentTableLength = GetComponentsLength(tableName, nonMandatoryFieldName)
                Else
                    ' For non-master lists, size comes from column in the component table
                    dtComponentTableLength = GetComponentsLength(nonMandatoryInternalName, tableName)
                End If
                ' A positive width is returned as is. A DBNull, non-numeric, zero or negative
                ' width gives 65535, and a missing schema row gives 100.
                If dtComponentTableLength IsNot Nothing AndAlso dtComponentTableLength.Rows.Count > 0 Then
                    ' Return the field width
                    Dim characterMaximumLengthValue As Object = dtComponentTableLength.Rows(0)("CHARACTER_MAXIMUM_LENGTH")
                    Dim size As Integer

                    If characterMaximumLengthValue IsNot DBNull.Value AndAlso Integer.TryParse(characterMaximumLengthValue.ToString(), size) Then
                        If size > 0 Then
                            Return size
                        End If
                    End If
                    Return 65535

                Else
                    Return 100
                End If
            ElseIf dataType = EnumPropertyDataType.Currency Then
                ' Currency values are limited to 15 characters, whatever the schema says.
                Return 15
            End If
        Catch ex As Exception
            ' A limit of 0 makes any non-empty value fail CheckPropertyValues, unless its type is
            ' Number or YesNo.
            Return 0
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' A value longer than maxLength shows a modal message built from resource strings and returns
    ''' False. An empty value always passes, because 0 is never greater than a non-negative limit. A
    ''' Nothing value throws on Length instead.
    ''' </summary>
    Private Function CheckPropertyValues(ByVal PropertyInternalName As String, ByVal oValue As String, Optional ByRef displayName As String = "", Optional ByVal datatype As Integer = 0, Optional ByVal maxLength As Integer = 0) As Boolean


        ' Number and YesNo types are never length-checked.
        If oValue.Length > maxLength AndAlso datatype <> EnumPropertyDataType.Number AndAlso datatype <> EnumPropertyDataType.YesNo Then
            MsgBox(oResManager.GetString("TextLengthOf") & displayName & oResManager.GetString("ExceedsTheCharacterLimitOf") & maxLength & oResManager.GetString("Characters"), MsgBoxStyle.OkOnly, oResManager.GetString("SaveToLibrary"))

            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Both branches return the same seven columns ordered by DisplayName in a table named
    ''' PropertywithDataType. The SQL path joins PropertyDataType to get the type name, and the
    ''' other path reads the type ID column and leaves the type column to
    ''' AddPropertyTypeToDataTable.
    ''' </summary>
    Public Function GetPropertyandPropertydatatype() As DataTable
        If UseSQLLibrary = True Then
            Dim sSQL As String = "select Properties.DisplayName, Properties.InternalName ,UseMasterList,PropertyDataType.PropertyType ,LinkedTableName,InternalFieldName,TableName from properties, PropertyDataType where Properties.PropertyDataType = PropertyDataType.PropertyTypeID order by Properties.DisplayName "
            Return FillUsingAdapterAndReturnDataTable(sSQL, "PropertywithDataType")
        Else
            Dim dt As DataTable
            Dim sSQL As String
            'Modified on 3-Oct-2014 to get the UseMasterList & TableName values
            sSQL = "SELECT DisplayName, InternalName, UseMasterList, PropertyDataType, LinkedTableName, InternalFieldName, TableName FROM Properties ORDER BY DisplayName"
            dt = FillUsingAdapterAndReturnDataTable(sSQL, "PropertywithDataType")
            AddPropertyTypeToDataTable(dt)
            Return dt
        End If
    End Function
    ''' <summary>
    ''' GetTableName returns the table and fills both name variables by reference. The value is
    ''' checked and inserted against the newInternalName column of that table. An existing value
    ''' returns True with no insert.
    ''' </summary>
    Public Function InsertMasterPropertyValue(ByVal internalName As String, ByVal PropertyValue As String) As Boolean
        Dim oldInternalname As String = String.Empty
        Dim newInternalName As String = String.Empty
        Dim TableName As String
        TableName = GetTableName(internalName, oldInternalname, newInternalName)
        If Not IsMasterPropertyValueExists(TableName, newInternalName, PropertyValue) Then
            Dim sSQL As String
            If UseSQLLibrary = True Then
                ' The table and column are bracket-quoted by QuoteIdentifier, and the value has
                ' its quotes doubled. Only the N prefix differs between the two paths.
                sSQL = "Insert Into " & QuoteIdentifier(TableName) & "(" & QuoteIdentifier(newInternalName) & ") Values(N'" & Replace(PropertyValue, "'", "''") & "')"
            Else
                sSQL = "Insert Into " & QuoteIdentifier(TableName) & "(" & QuoteIdentifier(newInternalName) & ") Values('" & Replace(PropertyValue, "'", "''") & "')"
            End If

            Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Same check-then-insert pattern: an existing manufacturer name counts as success.
    ''' </summary>
    Public Function InsertManufacturer(ByVal manufacturer As String) As Boolean
        If Not IsManufacturerExists(manufacturer) Then
            Dim sSQL As String
            If UseSQLLibrary = True Then
                sSQL = "Insert Into Manufacturer(Manufacturer) Values(N'" & Replace(manufacturer, "'", "''") & "')"
            Else
                sSQL = "Insert Into Manufacturer(Manufacturer) Values('" & Replace(manufacturer, "'", "''") & "')"
            End If

            Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Maps the UI type names to column types. Number and Currency are mapped only when
    ''' outility.UseSQLLibrary is set; otherwise they, like any unmatched name, go into the ALTER
    ''' statement unchanged.
    ''' </summary>
    Public Function ModifyDataType(ByVal InternalName As String, ByVal DataType As String) As Boolean

        If DataType = "Text" Then
            DataType = GetDataType("TEXT(100)")
        ElseIf DataType = "Yes/No" Then
            DataType = GetDataType("LOGICAL")
        ElseIf DataType = "Number" And outility.UseSQLLibrary Then
            DataType = "Float"
        ElseIf DataType = "Currency" And outility.UseSQLLibrary Then
            DataType = "Money"
        End If

        Dim InternalNameBeforeChange As String = String.Empty
        Dim InternalNameAfterChange As String = String.Empty
        Dim TableName As String = GetTableName(InternalName, InternalNameBeforeChange, InternalNameAfterChange)

        Dim sSQL As String = String.Empty
        ' For a master-list property, the column lives in the table GetTableName returns.
        ' Otherwise the first by-reference output is used as the table name.
        If IsPRopertyHasMasterList(InternalName) Then
            sSQL = "ALTER TABLE " & QuoteIdentifier(TableName) & "  ALTER COLUMN " & QuoteIdentifier(InternalNameAfterChange) & " " & DataType
        Else
            sSQL = "ALTER TABLE " & QuoteIdentifier(InternalNameBeforeChange) & "  ALTER COLUMN " & QuoteIdentifier(InternalNameAfterChange) & " " & DataType
        End If

        Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)

    End Function
    Public Function InsertCavity(ByVal Name As String, ByVal Category As String) As Boolean
        If Category.Trim = String.Empty Then
            Category = "Undefined"
        End If
        If Not IsCavityExists(Name) Then
            Dim sSQL As String
            sSQL = "Insert Into CavityName(CavityName,DefinedBy) Values(" & AddQuotes(Name) & "," & AddQuotes(Category) & ")"

            Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Derives every name from the next free ID. Example: last ID 7 with no Name gives internal
    ''' name Property8, table ComponentProperty8, and display name the Property resource plus " 8".
    ''' Name "Flow Rate" gives FlowRate and ComponentFlowRate.
    ''' </summary>
    Public Function InsertModelProperty(ByVal DataType As String, ByVal UnitCategoryID As Integer, ByVal CreateMasterValueTable As Boolean, Optional ByVal Name As String = "") As String
        Dim propID As Integer = GetLastModelPropertyIDUsed() + 1

        Dim internalDisplayname As String = "Property" & propID
        If Not Name.Trim = String.Empty Then
            internalDisplayname = Name.Replace(" ", String.Empty)
        Else
            Name = oResManager.GetString("Property") & " " & propID
        End If

        Dim internalName As String = internalDisplayname
        Dim internalTableName As String = "Component" & internalName

        ' The type ID is looked up with the UI type name, before DataType is replaced by the
        ' database column type below.
        Dim propDataTypeID As Integer = mvarHyDrawGenData.GetPropDataTypeID(DataType)

        If DataType = "Text" Then
            DataType = GetDataType("TEXT(100)")
        ElseIf DataType = "Yes/No" Then
            DataType = GetDataType("LOGICAL")
        End If


        ' If the transaction cannot start, the method returns an empty string and has written
        ' nothing.
        Dim tran As OleDbTransaction = Nothing
        Try
            tran = oConn.BeginTransaction
        Catch ex As Exception
            Return String.Empty
        End Try

        ' The new property is editable, not a display property and not user data. Both field names
        ' are the internal name, and LinkedTableName points at the Component-prefixed table.
        Dim sSQL As String = "Insert Into Properties(InternalName,DisplayName,PropertyDataType,UnitCategory,AllowEdit,DisplayProperty,UserData,InternalFieldName,ExternalFieldName,TableName,LinkedTableName, UseMasterList)"
        If UseSQLLibrary = True Then
            sSQL = sSQL & " Values(" & AddQuotes(internalName) & ",N" & AddQuotes(Name) & "," & propDataTypeID & "," & UnitCategoryID & ", " _
                        & GetBooleanValue(True) & " , " & GetBooleanValue(False) & " , " & GetBooleanValue(False) & " ," & AddQuotes(internalName) & "," & AddQuotes(internalName) & "," & AddQuotes(internalDisplayname) & "," & AddQuotes(internalTableName) & "," & GetBooleanValue(CreateMasterValueTable) & ")"
        Else
            sSQL = sSQL & " Values(" & AddQuotes(internalName) & "," & AddQuotes(Name) & "," & propDataTypeID & "," & UnitCategoryID & ", " _
                        & GetBooleanValue(True) & " , " & GetBooleanValue(False) & " , " & GetBooleanValue(False) & " ," & AddQuotes(internalName) & "," & AddQuotes(internalName) & "," & AddQuotes(internalDisplayname) & "," & AddQuotes(internalTableName) & "," & GetBooleanValue(CreateMasterValueTable) & ")"
        End If

        If CommandExicuteNonQuery(sSQL, tran) = True Then
            If CreateMasterValueTable = True Then
                ' With a master list, the per-component table stores only a foreign ID into the
                ' master table. Without one, it stores the value itself in a column of the chosen
                ' type.
                sSQL = "CREATE TABLE " & QuoteIdentifier(internalTableName) & " (ModelCodeID " & GetDataType("long") & " PRIMARY KEY," & QuoteIdentifier(internalName & "ID") & " " & GetDataType("long") & ")"
            Else
                sSQL = "CREATE TABLE " & QuoteIdentifier(internalTableName) & " (ModelCodeID " & GetDataType("long") & "  PRIMARY KEY," & QuoteIdentifier(internalName) & " " & DataType & " )"
            End If

            If CommandExicuteNonQuery(sSQL, tran) = True Then
                If CreateMasterValueTable = True Then
                    ' The master table's COUNTER key numbers each distinct value, and those
                    ' numbers are what the ID column of the Component-prefixed table holds.
                    sSQL = "CREATE TABLE " & QuoteIdentifier(internalDisplayname) & "(" & QuoteIdentifier(internalName & "ID") & " " & GetDataType("COUNTER") & " CONSTRAINT PrimaryKey PRIMARY KEY,   " & QuoteIdentifier(internalName) & " " & DataType & " )"
                    If CommandExicuteNonQuery(sSQL, tran) = True Then
                        ' The counter moves from propID-1 to propID only if it still holds the
                        ' value read at the start. The result is not checked before Commit.
                        sSQL = "Update LastUsedPropertyID Set LastModelPropId = " & propID & " Where LastModelPropId = " & propID - 1
                        CommandExicuteNonQuery(sSQL, tran)
                        tran.Commit()
                        tran.Dispose()
                        ' The display name is returned; an empty string is the failure signal for
                        ' every branch.
                        Return Name
                    Else
                        tran.Rollback()
                        tran.Dispose()
                        Return String.Empty
                    End If
                Else
                    sSQL = "Update LastUsedPropertyID Set LastModelPropId = " & propID & " Where LastModelPropId = " & propID - 1
                    CommandExicuteNonQuery(sSQL, tran)
                    tran.Commit()
                    tran.Dispose()
                    Return Name
                End If

            Else
                tran.Rollback()
                tran.Dispose()
                Return String.Empty
            End If
        Else
            tran.Rollback()
            tran.Dispose()
            Return String.Empty
        End If
    End Function
    
    ''' <summary>
    ''' Uses the same naming as InsertModelProperty but expects the Properties row to exist already.
    ''' It updates that row's TableName and LinkedTableName, creates the tables, does not advance
    ''' LastUsedPropertyID, and returns the internal name rather than the display name.
    ''' </summary>
    Public Function CreateModelPropTables(ByVal DataType As String, ByVal CreateMasterList As Boolean, ByVal Name As String) As String
        Dim propID As Integer = GetLastModelPropertyIDUsed() + 1

        Dim internalDisplayname As String = "Property" & propID
        If Not Name.Trim = String.Empty Then
            internalDisplayname = Name.Replace(" ", String.Empty)
        End If
        Dim internalName As String = internalDisplayname
        Dim internalTableName As String = "Component" & internalName
        Dim tran As OleDbTransaction = Nothing
        Try
            tran = oConn.BeginTransaction
        Catch ex As Exception
            Return String.Empty
        End Try
        ' Only Text is mapped here, so Yes/No and other type names reach CREATE TABLE unchanged.
        If DataType = "Text" Then
            DataType = GetDataType("TEXT(100)")

        End If
        Dim sSQL As String

        ' The row is matched by InternalName equal to the derived name, so a Name containing
        ' spaces only matches if the stored internal name had its spaces removed the same way.
        sSQL = "Update  Properties set TableName = '" & Replace(internalDisplayname, "'", "''") & "' , LinkedTableName = 'Component" & Replace(internalDisplayname, "'", "''") & "' Where InternalName = '" & Replace(internalDisplayname, "'", "''") & "'"

        If CommandExicuteNonQuery(sSQL, tran) = True Then
            If CreateMasterList = True Then
                sSQL = "CREATE TABLE " & QuoteIdentifier(internalTableName) & " (ModelCodeID " & GetDataType("long") & "  PRIMARY KEY," & QuoteIdentifier(internalDisplayname & "ID") & " " & GetDataType("long") & " )"
            Else
                sSQL = "CREATE TABLE " & QuoteIdentifier(internalTableName) & " (ModelCodeID " & GetDataType("long") & "  PRIMARY KEY," & QuoteIdentifier(internalDisplayname) & " " & DataType & " )"
            End If

            If CommandExicuteNonQuery(sSQL, tran) = True Then
                If CreateMasterList = True Then
                    sSQL = "CREATE TABLE " & QuoteIdentifier(internalDisplayname) & " (" & QuoteIdentifier(internalName & "ID") & "   " & GetDataType("COUNTER") & " CONSTRAINT PrimaryKey PRIMARY KEY, " & "  " & QuoteIdentifier(internalName) & " " & DataType & " )"
                    If CommandExicuteNonQuery(sSQL, tran) = True Then
                        tran.Commit()
                        tran.Dispose()
                        Return internalDisplayname
                    Else
                        tran.Rollback()
                        tran.Dispose()
                        Return String.Empty
                    End If
                Else
                    tran.Commit()
                    tran.Dispose()
                    Return internalDisplayname
                End If

            Else
                tran.Rollback()
                tran.Dispose()
                Return String.Empty
            End If
        Else
            tran.Rollback()
            tran.Dispose()
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Design properties get no value tables, only a DesignProperties row. They are named
    ''' DesignProperty&lt;n&gt; from their own counter, and their type ID always comes from the Text
    ''' resource string.
    ''' </summary>
    Public Function InsertDesignProperty(ByVal DataType As String, ByVal UnitCategoryID As Integer) As String
        Dim propID As Integer = GetLastDesignPropertyIDUsed() + 1

        Dim internalName As String = "DesignProperty" & propID
        Dim Name As String = oResManager.GetString("DesignProperty") & " " & propID

        Dim propDataTypeID As Integer = mvarHyDrawGenData.GetPropDataTypeID(oResManager.GetString("Text"))


        Dim sSQL As String = "Insert Into DesignProperties(InternalName,DisplayName,PropertyDataType,UnitCategory,AllowEdit,DisplayProperty)"


        If UseSQLLibrary = True Then
            sSQL = sSQL & " Values(" & AddQuotes(internalName) & ",N" & AddQuotes(Name) & "," _
                    & propDataTypeID & "," & UnitCategoryID & ", " & GetBooleanValue(True) & ", " & _
                    GetBooleanValue(False) & ")"
        Else
            sSQL = sSQL & " Values(" & AddQuotes(internalName) & "," & AddQuotes(Name) & "," _
                   & propDataTypeID & "," & UnitCategoryID & ", " & GetBooleanValue(True) & ", " & GetBooleanValue(False) & ")"
        End If

        Dim tran As OleDbTransaction = Nothing
        Try
            tran = oConn.BeginTransaction
        Catch ex As Exception
            Return String.Empty
        End Try

        ' The insert and the LastDesignPropID bump share one transaction, but only the insert's
        ' result decides between Commit and Rollback.
        If CommandExicuteNonQuery(sSQL, tran) Then
            sSQL = "Update LastUsedPropertyID Set LastDesignPropID = " & propID & " Where LastDesignPropID = " & propID - 1
            CommandExicuteNonQuery(sSQL, tran)
            tran.Commit()
            tran.Dispose()
            Return Name
        Else
            tran.Rollback()
            tran.Dispose()
            Return String.Empty
        End If

    End Function
    ''' <summary>
    ''' An existing link is not duplicated; the quantity is handed to UpdateAccessoryQty instead.
    ''' Qty defaults to 1.
    ''' </summary>
    Public Function InsertAccessoryLink(ByVal modelCodeID As Integer, ByVal AccessoryID As Integer, Optional ByVal Qty As Integer = 1) As Boolean
        If IsAcceessoryLinkedToModel(AccessoryID, modelCodeID) Then
            Return UpdateAccessoryQty(modelCodeID, AccessoryID, Qty)
        Else
            Dim sSQL As String = "Insert Into ComponentAccessories(ModelCodeID,AccessoryModelCodeID, Qty) Values(" & modelCodeID & "," & AccessoryID & "," & Qty & ")"
            Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
        End If
    End Function
    ''' <summary>
    ''' Both IDs are Object, so with Option Strict Off their string forms are concatenated into the
    ''' SQL text.
    ''' </summary>
    Public Function InsertDocsLink(ByVal modelCodeID As Object, ByVal DocsID As Object) As Boolean
        ' If the document is already linked, nothing is inserted, and that counts as success.
        If Not IsDocumentLinkedToModel(DocsID, modelCodeID) Then
            Dim sSQL As String = "Insert Into ComponentDocuments(ModelCodeID,DocumentID) Values(" & modelCodeID & "," & DocsID & ")"
            Return TransactedCommandExicuteNonQuery(sSQL, "", 0, 0)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so Flow]Rate becomes [Flow]]Rate].
    ''' </summary>
    Private Function QuoteIdentifier(ByVal name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

End Class
