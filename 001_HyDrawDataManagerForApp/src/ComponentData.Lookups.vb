Imports System.Data.OleDb
Imports HyDrawSystem.Utilities
Imports VestLocalization

Partial Public Class ComponentData
    Implements IDisposable


    ''' <summary>
    ''' Collects every ModelCodeID linked to the symbol name. Zero matching rows give an empty
    ''' Collection. Nothing is returned in two cases: the reader could not be opened, or a value
    ''' failed to parse. The Collection is the VB one, so its items are indexed from 1.
    ''' </summary>
    Public Function GetLinkedModelCodeID(symbolName As String) As Collection
        Dim cmdText As String

        ' When UseSQLLibrary is set, an N is placed before the quoted text. SQL Server then reads
        ' the literal as Unicode, so non-ASCII symbol names still match. The other branch builds
        ' the same query without that prefix.
        If UseSQLLibrary Then
            cmdText = "SELECT ModelCodeID From SymbolComponentLink Where SymbolName = N" & AddQuotes(symbolName)
        Else
            cmdText = "SELECT ModelCodeID From SymbolComponentLink Where SymbolName = " & AddQuotes(symbolName)
        End If
        Dim oDataReader As OleDbDataReader = GetDataReaderReader(cmdText)
        ' GetDataReaderReader returns Nothing on any failure instead of throwing, so the reader
        ' must be checked before Read is called.
        If oDataReader IsNot Nothing Then
            Dim oCollection As New Collection
            Try
                Do While oDataReader.Read
                    ' Each value goes through ToString and then Integer.Parse. A NULL column
                    ' becomes an empty string, Parse throws FormatException, and the Catch below
                    ' turns that into Nothing for the whole call.
                    oCollection.Add(Integer.Parse(oDataReader("ModelCodeID").ToString))
                Loop
                oDataReader.Close()
                Return oCollection
            Catch ex As Exception
                oDataReader.Close()
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds one full file path per matching row, in the form FolderPath\FolderName\FileName. It
    ''' joins Document to its subfolder and then to the subfolder's main folder. For example, the
    ''' row values "Root", "Sub" and "A.dwg" give "Root\Sub\A.dwg". No matching row leaves the array
    ''' as Nothing, and that is what the caller receives.
    ''' </summary>
    Public Function GetDocPath(documentID As Integer) As String()
        Dim cmdText As String = "Select FileName,DocumentSubFolders.FolderName,DocumentMainFolders.FolderPath " &
                          " From Document,DocumentSubFolders,DocumentMainFolders"

        cmdText &= " Where Document.SubFolderID = DocumentSubFolders.subFolderID And DocumentSubFolders.FolderID = DocumentMainFolders.FolderID " &
              " and Document.DocumentID = " & documentID

        Dim oDataReader As OleDbDataReader = GetDataReaderReader(cmdText)
        Dim path As String
        Dim pathName As String() = Nothing
        Try
            ' i is one ahead of the slot being filled. On the second row, i = 2, so ReDim Preserve
            ' makes the array two long and the path goes into index 1.
            Dim i As Integer = 1
            path = String.Empty
            Do While oDataReader.Read
                ' ReDim Preserve grows the array by one slot per row and keeps the paths already
                ' stored.
                ReDim Preserve pathName(i - 1)
                path = oDataReader("FolderPath").ToString()
                path = path & "\" & oDataReader("FolderName").ToString()
                path = path & "\" & oDataReader("FileName").ToString()
                pathName(i - 1) = path
                path = String.Empty
                i = i + 1
            Loop
            oDataReader.Close()
            Return pathName
        Catch ex As Exception
            If oDataReader IsNot Nothing Then oDataReader.Close()
            Return Nothing
        End Try
    End Function

    Public Function GetRootPath(FileName As String) As String
        ' Only the main folder path is returned, not the subfolder or file name. The match is on
        ' FileName alone.
        Dim cmdText As String = "SELECT dm.FolderPath from Document d,DocumentMainFolders dm,DocumentSubFolders ds where d.SubFolderID=ds.SubFolderID and ds.FolderID=dm.FolderID"
        cmdText &= " and d.FileName='" & EscapeSqlText(FileName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Reads three columns of the Properties row for internalName. Two come back through ByRef: the
    ''' linked table name and the internal field name. The table name is the return value. Only the
    ''' first row is read.
    ''' </summary>
    Private Function GetTableName(internalName As String, ByRef linkTable As String, ByRef FieldName As String) As String
        Dim cmdText As String = "Select TableName,LinkedTableName,InternalFieldName From Properties Where InternalName ='" & EscapeSqlText(internalName) & "'"
        Dim oDataReader As OleDbDataReader = GetDataReaderReader(cmdText)
        Dim tableName As String = String.Empty
        Try
            ' The return value of Read is not tested. With no matching row, reading a column
            ' throws, and the Catch returns an empty string. In that case the ByRef arguments keep
            ' whatever values the caller passed in.
            oDataReader.Read()
            linkTable = oDataReader("LinkedTableName").ToString()
            FieldName = oDataReader("InternalFieldName").ToString()
            tableName = oDataReader("TableName").ToString()
            oDataReader.Close()
            Return tableName
        Catch ex As Exception
            If oDataReader IsNot Nothing Then oDataReader.Close()
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as the private overload, but through the scalar helper and returning only
    ''' TableName.
    ''' </summary>
    Public Function GetTableName(internalName As String) As String
        Dim cmdText As String = "Select TableName From Properties Where InternalName ='" & EscapeSqlText(internalName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Runs the text on the shared connection oConn and hands the open reader to the caller. The
    ''' caller owns the reader and closes it; every caller in this class does so on both the success
    ''' and the failure path. Any exception, whether from building the command or from executing it,
    ''' is swallowed and turned into Nothing.
    ''' </summary>
    Private Function GetDataReaderReader(sqlCommandText As String) As OleDbDataReader
        Dim oCommand As OleDbCommand
        Try
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            Dim oDataReader As OleDbDataReader = oCommand.ExecuteReader()
            oCommand = Nothing
            Return oDataReader
        Catch ex As Exception
            oCommand = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal; for example, O'Neil
    ''' becomes O''Neil. Nothing is passed through unchanged. VB's &amp; treats Nothing as an empty
    ''' string, so a Nothing argument ends up as '' in the query.
    ''' </summary>
    Private Shared Function EscapeSqlText(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Public Function GetManufacturerID(Manufacturer As String) As String
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select ManufacturerID FROM Manufacturer WHERE Manufacturer =N" & AddQuotes(Manufacturer)
        Else
            cmdText = "Select ManufacturerID FROM Manufacturer WHERE Manufacturer =" & AddQuotes(Manufacturer)
        End If
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetManufacturer(ManufacturerID As String) As String
        Dim cmdText As String = "Select Manufacturer FROM Manufacturer WHERE ManufacturerID =" + ManufacturerID
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Chains three lookups: model code to ModelCodeID, then to ComponentTypeID, then to the type
    ''' name. If the middle step yields 0, GetCompTypeFromCompTypeID turns it into "None" instead of
    ''' running a query.
    ''' </summary>
    Public Function GetModelCompType(ModelCode As String) As String
        Dim ModelCodeID As Integer = getModelCodeIDbyModelCode(ModelCode)
        Dim compTypeID As Integer = GetCompTypeIdByModelCodeID(ModelCodeID)
        Dim compType As String = GetCompTypeFromCompTypeID(compTypeID)
        Return compType
    End Function

    Public Function GetComponentCode(ComponentTypeID As Integer) As String
        Dim cmdText As String = " Select ComponentCode From ComponentTypes Where ComponentTypeID = " & ComponentTypeID
        Dim ComponentCode As String = GetStringValueUsingCommandExecuteScalar(cmdText)
        ' Only a non-empty code is returned. An empty result falls off the end of the function, so
        ' the caller gets Nothing, not an empty string.
        If ComponentCode <> String.Empty Then
            Return ComponentCode
        End If
    End Function

    ''' <summary>
    ''' Reads one custom property value for a model. It uses the property's metadata row from
    ''' GetPropertyAttributes to decide which table and column to query. If the property has no
    ''' metadata row, it returns Nothing. Yes/no properties are turned into the localized "Yes" or
    ''' "No" text. modelCodeID is put into the SQL as given, so it must be numeric text.
    ''' </summary>
    Public Function GetCustPropDataByModelCodeID(ByVal modelCodeID As String, ByVal PropName As String) As String

        Dim cmdText As String
        Dim LinkedTableName As String = String.Empty
        Dim FieldName As String = String.Empty

        Dim PropertyAtt As DataTable = GetPropertyAttributes(PropName)

        If PropertyAtt.Rows.Count = 0 Then
            Return Nothing
        End If


        ' Only the first attributes row is used. The metadata columns are read from it without
        ' NULL checks.
        Dim PropertyDataType As Integer = PropertyAtt.Rows(0)("PropertyDataType")
        LinkedTableName = PropertyAtt.Rows(0)("LinkedTableName").ToString()
        FieldName = PropertyAtt.Rows(0)("InternalFieldName").ToString()
        Dim TableName As String = PropertyAtt.Rows(0)("TableName").ToString()
        Dim UseMasterList As Boolean = PropertyAtt.Rows(0)("UseMasterList")
        ' A master-list property keeps its values in a table named TableName, and the per-model
        ' link sits in LinkedTableName; the two are joined on the column TableName + "ID". For
        ' example, TableName "Color", LinkedTableName "CompColor", FieldName "Color" and ID 42
        ' give: Select [Color] From Color,CompColor Where Color.ColorID = CompColor.ColorID And
        ' CompColor.ModelCodeID = 42.
        If UseMasterList = True Then
            cmdText = "Select [" & FieldName
            cmdText = cmdText & "] From " & TableName + "," + LinkedTableName
            cmdText = cmdText + " Where " + TableName + "." + TableName + "ID = " + LinkedTableName + "." + TableName + "ID And " & LinkedTableName & ".ModelCodeID = " & modelCodeID
        Else
            ' Without a master list, the value is stored directly in the linked table. The field
            ' name is bracketed, so names with spaces still work.
            cmdText = "Select [" & FieldName
            cmdText = cmdText & "] From " & LinkedTableName
            cmdText = cmdText + " Where " + LinkedTableName + ".ModelCodeID = " + modelCodeID
        End If

        ' For a yes/no property, the stored text "True" or "False" is mapped to the resource
        ' strings "Yes" or "No". Any other text, including an empty result, becomes "".
        If Not IsYesNoProperty(PropertyDataType) Then
            Return GetStringValueUsingCommandExecuteScalar(cmdText)
        Else
            Dim TempValue As String = GetStringValueUsingCommandExecuteScalar(cmdText)

            If TempValue = "True" Then
                Return oResManager.GetString("Yes")
            ElseIf TempValue = "False" Then
                Return oResManager.GetString("No")
            Else
                Return ""
            End If
        End If
    End Function

    Public Function GetCompTypeFromCompTypeID(ByVal compID As Integer) As String
        Dim cmdText As String
        ' Zero is treated as "no type": the method returns "None" and does not run a query.
        If compID = 0 Then Return "None"

        cmdText = "Select componenttype"
        cmdText &= " from ComponentTypes"
        cmdText += " where ComponentTypeId=" & compID

        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Looks up the model's type ID itself and then reads the type name. Unlike
    ''' GetCompTypeFromCompTypeID, it has no shortcut for 0, so a type ID of 0 is still sent to the
    ''' database.
    ''' </summary>
    Public Function GetModelComponentType(ModelCodeID As Integer) As String
        Dim compID As Integer = GetCompTypeIdByModelCodeID(ModelCodeID)
        Dim cmdText As String
        cmdText = "Select componenttype"
        cmdText &= " from ComponentTypes"
        cmdText += " where ComponentTypeId=" & compID
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetModelApplicationName(ModelCodeID As Integer) As String
        ' The application ID comes from the Components row. The name is then resolved by
        ' mvarHyDrawGenData, not by this class.
        Dim AppID As Integer = GetApplicationID(ModelCodeID)
        Dim AppName As String = mvarHyDrawGenData.GetApplicationName(AppID)
        Return AppName
    End Function

    Public Function GetCavityID(ByVal cavity As String, Category As String) As Integer
        ' InsertCavity runs first with the same name and category. The ID is then looked up by
        ' name only, so Category plays no part in which row is returned.
        InsertCavity(cavity, Category)
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select CavityNameID From CavityName Where CavityName = N" & AddQuotes(cavity)
        Else
            cmdText = "Select CavityNameID From CavityName Where CavityName = " & AddQuotes(cavity)
        End If

        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetCavityCategory(CavityName As String) As String
        Dim cmdText As String
        If UseSQLLibrary Then
            ' Reads the DefinedBy column, which is the category stored for the cavity name.
            ' GetMasterPropertyID writes 'NoCategory' into this column for cavities it creates.
            cmdText = "Select DefinedBy From CavityName  Where CavityName =N'" & EscapeSqlText(CavityName) & "'"
        Else
            cmdText = "Select DefinedBy From CavityName  Where CavityName ='" & EscapeSqlText(CavityName) & "'"
        End If
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' The model code ID is an Integer, so it goes into the SQL as a plain number.
    ''' </summary>
    Public Function GetModelCodebyModelCodeID(modelCodeID As Integer) As String
        Dim cmdText As String = "Select ModelCode from Components Where ModelCodeID =" & modelCodeID
        Return GetStringValueUsingCommandExecuteScalar(cmdText)

    End Function

    ''' <summary>
    ''' Returns the BaseModel column, which getModelCodeIDbyBaseModel uses in the other direction.
    ''' </summary>
    Public Function GetModelFamilybyModelCode(modelCode As String) As String
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select BaseModel from Components Where ModelCode =N" & AddQuotes(modelCode)
        Else
            cmdText = "Select BaseModel from Components Where ModelCode =" & AddQuotes(modelCode)
        End If
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetPropertyDisplayname(internalName As String, unitType As EnumUnitType) As String
        Dim cmdText As String = "Select DisplayName From Properties where InternalName ='" & EscapeSqlText(internalName) & "'"
        Dim DisplayName As String = GetStringValueUsingCommandExecuteScalar(cmdText)
        Return DisplayName
    End Function

    Public Function GetPropertyDisplayname(internalName As String) As String
        Dim cmdText As String = "Select DisplayName From Properties where InternalName ='" & EscapeSqlText(internalName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetPropertyDisplayname(propertyID As Integer) As String
        Dim cmdText As String = "Select DisplayName From Properties where propertyID =" & propertyID
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetPropertyDisplayname(propertyID As Integer, unitType As EnumUnitType) As String
        Dim DisplayName As String = GetPropertyDisplayname(propertyID)
        Return DisplayName
    End Function

    Public Function GetPropertyInternalName(PropertyID As Integer) As String
        Dim cmdText As String = "Select InternalName From Properties where PropertyID =" & PropertyID
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function


    ''' <summary>
    ''' Reverse of GetPropertyDisplayname. It uses the Unicode N prefix for SQL Server, because
    ''' display names may be localized text.
    ''' </summary>
    Public Function GetPropertyInternalName(DisplayName As String) As String
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select InternalName From Properties where DisplayName =N'" & EscapeSqlText(DisplayName) & "'"
        Else
            cmdText = "Select InternalName From Properties where DisplayName ='" & EscapeSqlText(DisplayName) & "'"
        End If


        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDesignPropertyDisplayName(PropID As Integer) As String
        Dim cmdText As String = "Select DisplayName From DesignProperties where PropertyID =" & PropID & ""
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDesignPropertyDisplayName(oInternalName As String) As String
        Dim cmdText As String = "Select DisplayName From DesignProperties where InternalName ='" & EscapeSqlText(oInternalName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Same reverse lookup as GetPropertyInternalName, but against DesignProperties, which is a
    ''' separate table with its own PropertyID values.
    ''' </summary>
    Public Function GetDesignPropertyInternalName(displayName As String) As String
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select InternalName From DesignProperties where DisplayName =N'" & EscapeSqlText(displayName) & "'"
        Else
            cmdText = "Select InternalName From DesignProperties where DisplayName ='" & EscapeSqlText(displayName) & "'"
        End If

        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDesignPropertyInternalName(PropID As Integer) As String
        Dim cmdText As String = "Select InternalName From DesignProperties where PropertyID =" & PropID & ""
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function HasSymbol(CompTypeID As Integer) As Boolean
        Dim cmdText As String = "Select HasSymbol From ComponentTypes Where ComponentTypeId = " & CompTypeID
        Return GetBooleanValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDesignPropSearchOperator(DesignPropInternalName As String) As String
        Dim cmdText As String = "Select SearchOperator From DesignProperties Where InternalName = '" & EscapeSqlText(DesignPropInternalName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDesignPropSearchDeviation(DesignPropInternalName As String) As Double
        Dim cmdText As String = "Select SearchLimit From DesignProperties Where InternalName = '" & EscapeSqlText(DesignPropInternalName) & "'"
        Return Convert.ToDouble(GetValueUsingCommandExecuteScalar(cmdText))
    End Function

    ''' <summary>
    ''' Find-or-create for a master-list value. It looks up the ID of propertyData in
    ''' PropertyTableName. If none is found, it inserts the value and runs the same lookup again to
    ''' get the new ID. The ID column is assumed to be the table name plus "ID"; for example, table
    ''' Material with column Material and data Steel queries: Select MaterialID From Material Where
    ''' Material='Steel'.
    ''' </summary>
    Friend Function GetMasterPropertyID(PropertyTableName As String, columnName As String, propertyData As String, Optional displayName As String = "", Optional dataType As Integer = 0, Optional MaxLength As Integer = 0) As Integer

        ' The value is escaped once here and used as-is in both the SELECT and the INSERT. Callers
        ' pass raw text.
        propertyData = EscapeSqlText(propertyData)

        Dim cmdText As String = "Select " & PropertyTableName & "ID From " & PropertyTableName & " Where " & columnName & "="
        If UseSQLLibrary Then
            cmdText = cmdText & "N'" & propertyData & "'"
        Else
            cmdText = cmdText & "'" & propertyData & "'"
        End If

        Dim masterID As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        ' For an Integer, Nothing equals 0. So a result of 0, whether the row is missing or the
        ' helper returned the default, sends control to the insert branch.
        If masterID = Nothing Then
            Dim cmdText2 As String
            ' CavityName rows also need a DefinedBy value. New cavity names created here are filed
            ' under 'NoCategory'.
            If PropertyTableName = "CavityName" Then
                cmdText2 = "Insert Into " & PropertyTableName & "(" & columnName & ",DefinedBy) Values("
                If UseSQLLibrary Then
                    cmdText2 = cmdText2 & "N'" & propertyData & "','NoCategory')"
                Else
                    cmdText2 = cmdText2 & "'" & propertyData & "','NoCategory')"
                End If
            Else
                cmdText2 = "Insert Into " & PropertyTableName & "(" & columnName & ") Values("
                If UseSQLLibrary Then
                    cmdText2 = cmdText2 & "N'" & propertyData & "')"
                Else
                    cmdText2 = cmdText2 & "'" & propertyData & "')"
                End If
            End If

            ' The insert goes through the transacted helper, along with the display name, data
            ' type and maximum length. The SELECT built above (cmdText) is then re-run to read the
            ' ID of the row just inserted.
            TransactedCommandExicuteNonQuery(cmdText2, displayName, dataType, MaxLength)
            masterID = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        End If
        Return masterID
    End Function

    ''' <summary>
    ''' Gives the model property that a design property is tied to. The value is an ID in
    ''' Properties, not in DesignProperties.
    ''' </summary>
    Public Function GetDesignPropLinkedModelPropertyID(DesignPropInternalName As String) As Integer
        Dim cmdText As String = "Select ModelPropertyID From DesignProperties Where InternalName = '" & EscapeSqlText(DesignPropInternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetPropertyID(displayName As String) As Integer
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select PropertyID From Properties Where DisplayName = N'" & EscapeSqlText(displayName) & "'"
        Else
            cmdText = "Select PropertyID From Properties Where DisplayName = '" & EscapeSqlText(displayName) & "'"
        End If
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetPropertyIDByInternalName(InternalName As String) As Integer
        Dim cmdText As String = "Select PropertyID From Properties Where InternalName = '" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDesignPropertyID(displayName As String) As Integer
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select PropertyID From DesignProperties Where DisplayName = N'" & EscapeSqlText(displayName) & "'"
        Else
            cmdText = "Select PropertyID From DesignProperties Where DisplayName = '" & EscapeSqlText(displayName) & "'"
        End If
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDesignPropertyUnitCategoryID(InternalName As String) As Integer
        Dim cmdText As String = "Select UnitCategory From DesignProperties where InternalName ='" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetPropertyDataTypeID(PropID As Integer) As Integer
        Dim cmdText As String = "Select PropertyDataType From Properties where PropertyID = " & PropID
        Dim datatype As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        Return datatype
    End Function

    Public Function GetModelPropertySortKey(compTypeID As Integer, PropertyID As Integer) As Integer
        ' Sort keys are stored per pair of component type and property. The same property can have
        ' a different position in each type.
        Dim cmdText As String = "Select SortKey From ComponentProperties Where ComponentTypeID =" & compTypeID & " and PropertyID = " & PropertyID
        Dim SortKey As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        Return SortKey
    End Function

    Public Function GetDesignPropertySortKey(compTypeID As Integer, PropertyID As Integer) As Integer
        Dim cmdText As String = "Select SortKey From ComponentDesignProperties Where ComponentTypeID =" & compTypeID & " and PropertyID = " & PropertyID
        Dim SortKey As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        Return SortKey
    End Function

    ''' <summary>
    ''' modelCodeID is a String placed into the SQL without quotes, so it must be numeric text.
    ''' </summary>
    Public Function GetCompTypeIdByModelCodeID(modelCodeID As String) As Integer
        Dim cmdText As String = "Select ComponentTypeID From Components Where ModelCodeID =" & modelCodeID
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetApplicationID(modelCodeID As String) As Integer
        Dim cmdText As String = "Select ApplicationID From Components Where ModelCodeID =" & modelCodeID
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetApplicationIDFromComponentType(ComponentType As String) As Integer
        Dim cmdText As String = "Select ApplicationID From ComponentTypes Where ComponentType ='" & EscapeSqlText(ComponentType) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' The type name is unique only within an application, so both the type name and ApplicationID
    ''' are needed to pick out the ID.
    ''' </summary>
    Public Function GetCompTypeIDFromCompType(compType As String, ApplicationID As Integer) As Integer
        Dim cmdText As String
        cmdText = "Select ComponentTypeID"
        cmdText &= " from ComponentTypes"
        cmdText += " where componenttype=" + AddQuotes(compType)
        cmdText += " and ApplicationID=" & ApplicationID
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function getModelCodeIDbyPartNumber(PartNumber As String) As Integer
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select ModelCodeID from ComponentPartNumber Where PartNumber =N'" & EscapeSqlText(PartNumber) & "'"
        Else
            cmdText = "Select ModelCodeID from ComponentPartNumber Where PartNumber ='" & EscapeSqlText(PartNumber) & "'"
        End If


        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function getModelCodeIDbyModelCode(modelCode As String) As Integer
        ' Quotes are doubled inline here. Unlike EscapeSqlText, this throws on a Nothing model
        ' code.
        modelCode = modelCode.Replace("'", "''")
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select ModelCodeID from Components Where ModelCode =N'" & modelCode & "'"
        Else
            cmdText = "Select ModelCodeID from Components Where ModelCode ='" & modelCode & "'"
        End If

        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' LIKE is used instead of =. Pattern characters in the argument act as wildcards, because
    ''' EscapeSqlText only doubles quotes. Without any wildcard, it matches the same way as an
    ''' equality test.
    ''' </summary>
    Public Function getModelCodeIDbyModelCodeOrBase(modelCode As String) As Integer
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select ModelCodeID from Components Where ModelCode Like N'" & EscapeSqlText(modelCode) & "'"
        Else
            cmdText = "Select ModelCodeID from Components Where ModelCode Like '" & EscapeSqlText(modelCode) & "'"
        End If

        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' A base model can cover many model codes, so all matching IDs come back as rows of a
    ''' DataTable, not as a single scalar.
    ''' </summary>
    Public Function getModelCodeIDbyBaseModel(BaseModel As String) As DataTable
        Dim cmdText As String
        If UseSQLLibrary Then
            cmdText = "Select ModelCodeID from Components Where BaseModel =N'" & EscapeSqlText(BaseModel) & "'"
        Else
            cmdText = "Select ModelCodeID from Components Where BaseModel ='" & EscapeSqlText(BaseModel) & "'"
        End If
        Return FillUsingAdapterAndReturnDataTable(cmdText, "ModelCodeID")
    End Function

    ''' <summary>
    ''' MAX over the type's sort keys gives the current highest position, for example 7 when keys 1
    ''' to 7 exist. With no rows, SQL yields NULL; what that becomes is decided by
    ''' GetIntegerValueUsingCommandExecuteScalar.
    ''' </summary>
    Public Function GetMaxSortKey(compTypeId As Integer) As Integer
        Dim cmdText As String = "Select MAX(SortKey) from componentProperties  where ComponentTypeID=" & compTypeId
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetMaxDesignPropertySortKey(compTypeId As Integer) As Integer
        Dim cmdText As String = "Select MAX(SortKey) from componentDesignProperties  where ComponentTypeID=" & compTypeId
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetPropertyDataTypeID(InternalName As String) As Integer
        Dim cmdText As String = "Select PropertyDataType From Properties where InternalName ='" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDesignPropertyDataTypeID(InternalName As String) As Integer
        Dim cmdText As String = "Select PropertyDataType From DesignProperties where InternalName ='" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function


    Public Function isDocumentExists(fileName As String) As Boolean
        Dim cmdText As String = "Select Count(*) From Document Where FileName ='" & EscapeSqlText(fileName) & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Any count above zero, including duplicates of the same path, counts as existing.
    ''' </summary>
    Friend Function isDocumentRootFolderExists(folderPath As String) As Boolean
        Dim cmdText As String = "Select Count(*) From DocumentMainFolders Where FolderPath = " & AddQuotes(folderPath)
        Dim count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If (count = 0) Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Function isWebFolder(folderPath As String) As Boolean
        Dim cmdText As String = "Select isWebFolder From DocumentMainFolders Where FolderPath = " & AddQuotes(folderPath)
        Return GetBooleanValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' A main folder is in use as soon as any subfolder points at it.
    ''' </summary>
    Public Function isDocumentRootFolderUsed(FolderID As Integer) As Boolean
        Dim cmdText As String = "Select Count(*) From DocumentSubFolders Where FolderID = " & FolderID
        Dim count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If (count = 0) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A subfolder is in use as soon as any document points at it.
    ''' </summary>
    Public Function isDocumentSubFolderUsed(SubFolderID As Integer) As Boolean
        Dim cmdText As String = "Select Count(*) From Document Where SubFolderID = " & SubFolderID
        Dim count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If (count = 0) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function GetDocsDescriptionId(category As String) As Integer
        Dim cmdText As String = "Select DescriptionID From DocumentDescription Where Description = " & AddQuotes(category)
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDocumentID(FileName As String) As Integer
        Dim cmdText As String = "Select DocumentID From Document Where FileName ='" & EscapeSqlText(FileName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function DeleteDocumentIDFromModelCodeID(ModeCodeID As String) As Integer
        ' CInt runs before the value enters the SQL, so only an integer is placed in the
        ' statement. Non-numeric text throws InvalidCastException. Text like "12.6" is rounded to
        ' 13.
        Dim CmdText As String = "Delete From ComponentDocuments Where ModelCodeID=" & CInt(ModeCodeID)
        Dim displayName As String = ""
        Dim dataType As Integer = 0
        Dim MaxLength As Integer = 0
        TransactedCommandExicuteNonQuery(CmdText, displayName, dataType, MaxLength)
    End Function

    Public Function GetDocumentIDFromModelCodeID(ModeCodeID As String) As DataTable
        ' Returns every column of every document link row for the model. CInt has the same
        ' conversion effect here as in DeleteDocumentIDFromModelCodeID.
        Dim cmdText As String = "Select * From ComponentDocuments Where ModelCodeID=" & CInt(ModeCodeID)
        Return FillUsingAdapterAndReturnDataTable(cmdText, "ComponentDocument")
    End Function

    Public Function GetDocSubFolderID(SubFolder As String, RootFolderID As Integer) As Integer
        ' Subfolder names are matched within one main folder, so the same name under different
        ' roots gives different IDs.
        Dim cmdText As String = "Select SubFolderID From DocumentSubFolders Where FolderName ='" & EscapeSqlText(SubFolder) & "' and FolderID=" & RootFolderID
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetDocsMainFolderID(mainFolderPath As String) As Integer
        Dim cmdText As String = "Select FolderID From DocumentMainFolders Where FolderPath ='" & EscapeSqlText(mainFolderPath) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function GetPropertyUnitCategoryID(InternalName As String) As Integer
        Dim cmdText As String = "Select UnitCategory From Properties where InternalName ='" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function IsPropertyMandatory(InternalName As String) As Boolean
        Dim cmdText As String = "Select MandatoryItem from Properties where InternalName='" & EscapeSqlText(InternalName) & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function IsPropertyEditable(InternalName As String) As Boolean
        Dim cmdText As String = "Select allowedit from Properties where InternalName='" & EscapeSqlText(InternalName) & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(cmdText)
    End Function

    Public Function IsPRopertyHasMasterList(InternalName As String) As Boolean
        Dim cmdText As String = "Select UseMasterList from Properties where InternalName='" & EscapeSqlText(InternalName) & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Reads back the stored type name and compares it to the input without regard to case. For
    ''' example, the input " valve " is trimmed and upper-cased to "VALVE", and it matches a stored
    ''' "Valve". The stored value is upper-cased but not trimmed.
    ''' </summary>
    Public Function CompTypeExists(ComponentType As String, ApplicationID As Integer) As Boolean
        Dim cmdText As String
        cmdText = "Select ComponentType"
        cmdText &= " from ComponentTypes"
        cmdText += " where ApplicationID=" & ApplicationID
        cmdText += " and componenttype=" + AddQuotes(ComponentType)
        Dim TempCompType As String = GetStringValueUsingCommandExecuteScalar(cmdText)
        If ComponentType.ToUpperInvariant.Trim = TempCompType.ToUpperInvariant Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function isDesignProperty(internalName As String) As Boolean
        Dim cmdText As String = "Select Count (*) From DesignProperties Where InternalName = " & AddQuotes(internalName)
        Return GetBooleanValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Reads the last model property ID handed out, kept in its own table, not computed from
    ''' Properties.
    ''' </summary>
    Private Function GetLastModelPropertyIDUsed() As Integer
        Dim cmdText As String = "Select LastModelPropId From LastUsedPropertyID"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    Private Function GetLastDesignPropertyIDUsed() As Integer
        Dim cmdText As String = "Select LastDesignPropId From LastUsedPropertyID"
        Return GetIntegerValueUsingCommandExecuteScalar(cmdText)
    End Function

    ''' <summary>
    ''' Resolves the type name to its ID within the application first, then counts link rows for
    ''' that ID and the property.
    ''' </summary>
    Public Function IsPropertyLinkedToComponentType(ComponentType As String, PropertyID As Integer, ApplicationID As Integer) As Boolean
        Dim Comptypeid As Integer = GetCompTypeIDFromCompType(ComponentType, ApplicationID)
        Dim cmdText As String = "Select Count(*) From ComponentProperties where  ComponentTypeID =" & Comptypeid & " and PropertyID =" & PropertyID
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsComponentTypeUsed(compID As Integer) As Boolean
        Dim cmdText As String = "Select Count(*) From Components where  ComponentTypeID =" & compID
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsComponentTypeGrpExist(ComponentType As String) As Boolean
        ' The argument is matched against GroupInternalName, so it must be a group's internal
        ' name.
        Dim cmdText As String = "Select Count(*) From ComponentTypeGroup where  GroupInternalName = '" & EscapeSqlText(ComponentType) & "' "
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function GetAllComponentTypes(ApplicationID As String) As DataTable
        Dim cmdText As String = "Select ComponentType From ComponentTypes where ApplicationID =" & ApplicationID
        Dim oDaTable As DataTable
        oDaTable = FillUsingAdapterAndReturnDataTable(cmdText, "ComponentDocument")

        Return oDaTable
    End Function

    ''' <summary>
    ''' The type name is quoted and escaped, but ApplicationID is a String placed into the SQL
    ''' unquoted, so it must be numeric text.
    ''' </summary>
    Public Function IsComponentTypeExist(ComponentType As String, ApplicationID As String) As Boolean
        Dim cmdText As String = "Select Count(*) From ComponentTypes where  ComponentType = '" & EscapeSqlText(ComponentType) & "' and ApplicationID =" & ApplicationID
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsPropertyUsed(PropertyID As Integer) As Boolean
        Dim cmdText As String = "Select Count(*) From ComponentProperties where  PropertyID = " & PropertyID
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsPropertyLinkedToComponentType(comptypeID As Integer, PropertyID As Integer) As Boolean
        Dim cmdText As String = "Select Count(*) From ComponentProperties where  ComponentTypeID =" & comptypeID & " and PropertyID = " & PropertyID
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks ComponentDisplayProperties, which is a separate link table from the
    ''' ComponentProperties one checked by IsPropertyUsed.
    ''' </summary>
    Public Function IsDisplayPropertyUsed(PropertyID As Integer) As Boolean
        Dim cmdText As String = "Select Count(*) From ComponentDisplayProperties where  PropertyID = " & PropertyID
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsDesignPropertyUsed(PropertyID As Integer) As Boolean
        Dim cmdText As String = "Select Count(*) From ComponentDesignProperties where PropertyID = " & PropertyID
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Resolves the type name to its ID with GetCompTypeIDFromCompType, then delegates to the
    ''' ID-based overload below.
    ''' </summary>
    Public Function IsDesignPropertyLinkedToComponentType(ComponentType As String, PropertyID As Integer, ApplicationID As Integer) As Boolean
        Dim comptypeID As Integer = GetCompTypeIDFromCompType(ComponentType, ApplicationID)
        Return IsDesignPropertyLinkedToComponentType(comptypeID, PropertyID)
    End Function

    Public Function IsDesignPropertyLinkedToComponentType(comptypeID As Integer, PropertyID As Integer) As Boolean
        ' Same counting pattern as the model-property check, but against the design-property link
        ' table.
        Dim cmdText As String = "Select Count(*) From ComponentDesignProperties where  ComponentTypeID =" & comptypeID & " and PropertyID = " & PropertyID
        Dim Count As Integer = GetIntegerValueUsingCommandExecuteScalar(cmdText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
