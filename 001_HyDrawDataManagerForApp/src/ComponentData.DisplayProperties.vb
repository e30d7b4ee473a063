' Answers existence and link questions with scalar COUNT queries, builds value lists for property
' pickers, moves document subfolders between root folders, links properties to component types,
' and creates and fills the display-property tables. Every scalar read goes through
' GetValueUsingCommandExecuteScalar on the shared connection oConn. Typed wrappers turn a failed
' query or a missing row into 0, False or an empty string, so callers cannot tell "absent" from
' "error". Writes go through TransactedCommandExicuteNonQuery or CommandExicuteNonQuery.
' UpdateDatabaseForDisplayProperties creates the DisplayProperties, DisplayPropertyInfo and
' ComponentDisplayProperties tables, so it has to run before the display-property methods can find
' them.
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports HyDrawDataManagerForApp.Utilities
Imports HyDrawSystem.Utilities
Imports VestLocalization
Imports System.String
Imports System.Math
Imports System.Windows.Forms
Imports HyDrawMasterData

Partial Public Class ComponentData
    Implements IDisposable

    ''' <summary>
    ''' Counts the rows of TableName whose FiledName equals Value. Only the value is quoted, with
    ''' single quotes doubled, so O'Neil becomes 'O''Neil'; the table and field names are inserted
    ''' exactly as given. A count of zero, or a failed query (which the integer wrapper turns into
    ''' 0), gives False.
    ''' </summary>
    Friend Function IsMasterPropertyValueExists(ByVal TableName As String, ByVal FiledName As String, ByVal Value As String) As Boolean
        Dim sqlText As String = "Select Count( *) from " & TableName & " Where " & FiledName & " = '" & VB.Replace(Value, "'", "''") & "'"
        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Passes FName to GetTableName, takes the table name from that call's return value, and then
    ''' uses FName as the column to compare against PropertyValue.
    ''' </summary>
    Friend Function IsMasterPropertyValueExists(ByVal internalName As String, ByVal PropertyValue As String) As Boolean
        Dim tName As String = String.Empty
        Dim FName As String = String.Empty
        Dim TableName As String = GetTableName(internalName, tName, FName)

        Return IsMasterPropertyValueExists(TableName, FName, PropertyValue)
    End Function

    ''' <summary>
    ''' Looks the name up in the Manufacturer column of the Manufacturer table, doubling single
    ''' quotes. It returns True for any nonzero count.
    ''' </summary>
    Public Function IsManufacturerExists(ByVal manufacturer As String) As Boolean
        Dim sqlText As String

        sqlText = "Select Count( *) from Manufacturer Where Manufacturer = '" & VB.Replace(manufacturer, "'", "''") & "'"

        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False

        Return True
    End Function


    ''' <summary>
    ''' Checks the CavityName table the same way, matching the whole name exactly.
    ''' </summary>
    Public Function IsCavityExists(ByVal Name As String) As Boolean
        Dim sqlText As String

        sqlText = "Select Count( *) from CavityName Where CavityName = '" & VB.Replace(Name, "'", "''") & "'"

        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Turns the category name into its description ID first, then counts the Document rows that
    ''' point at that ID. A nonzero count means the description is in use and should not be removed.
    ''' </summary>
    Public Function IsDocsDescriptionUsed(ByVal CategoryName As String) As Boolean
        Dim descriptionId As Integer = GetDocsDescriptionId(CategoryName)

        Dim sqlStr As String = "Select Count( *) from Document Where DescriptionId = " & descriptionId

        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlStr)
        If RecordCount = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Model families are matched against the Components column of BaseModel.
    ''' </summary>
    Private Function IsModelFamilyExists(ByVal ModelFamily As String) As Boolean
        Dim sqlText As String

        sqlText = "Select Count( *) from BaseModel Where Components = '" & VB.Replace(ModelFamily, "'", "''") & "'"

        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Any model code ID above zero counts as existing. Zero or a negative ID from
    ''' getModelCodeIDbyModelCode means absent.
    ''' </summary>
    Public Function IsModelCodeExists(ByVal ModelCode As String) As Boolean

        Dim modelCodeId As Integer = getModelCodeIDbyModelCode(ModelCode)
        If modelCodeId > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Descriptions are matched against the Components column of the Description table.
    ''' </summary>
    Private Function IsDescriptionExists(ByVal description As String) As Boolean
        Dim sqlText As String

        sqlText = "Select Count( *) from Description Where Components = '" & VB.Replace(description, "'", "''") & "'"

        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' True when at least one SymbolComponentLink row references this model code ID.
    ''' </summary>
    Private Function isCompDataLinkedToSymbol(ByVal ModelCodeID As Integer) As Boolean
        Dim sqlText As String
        sqlText = "Select Count(*) From SymbolComponentLink where ModelCodeID = " & ModelCodeID
        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)

        If RecordCount = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Counts rows where the model appears as an accessory, whichever model owns it.
    ''' IsAcceessoryLinkedToModel narrows this to one owner.
    ''' </summary>
    Private Function IsAcceessoryLinkedToAnyModel(ByVal ModelCodeID As Integer) As Boolean
        Dim sqlText As String
        sqlText = "Select Count(*) From ComponentAccessories where AccessoryModelCodeID = " & ModelCodeID
        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Both IDs must match in the same ComponentDocuments row for the result to be True.
    ''' </summary>
    Public Function IsDocumentLinkedToModel(ByVal DocumentID As Integer, ByVal ModelCodeID As Integer) As Boolean
        Dim sqlText As String
        sqlText = "Select Count(*) From ComponentDocuments where DocumentID = " & DocumentID & _
                    " and ModelCodeID = " & ModelCodeID
        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' AccessoryID is matched against AccessoryModelCodeID and ModelCodeID against the owning
    ''' model, in one row.
    ''' </summary>
    Public Function IsAcceessoryLinkedToModel(ByVal AccessoryID As Integer, ByVal ModelCodeID As Integer) As Boolean
        Dim sqlText As String
        sqlText = "Select Count(*) From ComponentAccessories where AccessoryModelCodeID = " & AccessoryID & _
                    " and ModelCodeID = " & ModelCodeID
        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Uses the Boolean wrapper. Convert.ToBoolean on the count gives True for any nonzero count
    ''' and False for zero or for a failed query.
    ''' </summary>
    Private Function IsPropertyLinkedToModelCode(ByVal TableName As String, ByVal ModelCodeID As Integer) As Boolean
        Dim sqlText As String
        sqlText = "Select Count( *) From " & TableName & " Where ModelCodeID =" & ModelCodeID
        Return GetBooleanValueUsingCommandExecuteScalar(sqlText)
    End Function

    ''' <summary>
    ''' Works like IsModelCodeExists, but resolves the ID from the part number.
    ''' </summary>
    Public Function IsPartNumberExists(ByVal PartNumber As String) As Boolean
        Dim ModelCodeID As Integer = getModelCodeIDbyPartNumber(PartNumber)
        If ModelCodeID > 0 Then Return True
        Return False
    End Function

    Public Function IsDocDescriptionExists(ByVal Description As String) As Boolean
        Dim sqlStr As String = "Select Count( *) from DocumentDescription Where Description = '" & VB.Replace(Description, "'", "''") & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(sqlStr)
    End Function
    ''' <summary>
    ''' With the SQL library the literal gets an N prefix so the comparison uses a Unicode string;
    ''' otherwise a plain literal is used. Either way, single quotes are doubled.
    ''' </summary>
    Public Function IsModelPropertyDisplayNameExists(ByVal displayName As String) As Boolean
        Dim sqlStr As String
        If MiscFunctions.UseSQLLibrary Then
            sqlStr = "Select Count(*) From Properties Where DisplayName = N'" & VB.Replace(displayName, "'", "''") & "'"
        Else
            sqlStr = "Select Count(*) From Properties Where DisplayName = '" & VB.Replace(displayName, "'", "''") & "'"
        End If
        Return GetBooleanValueUsingCommandExecuteScalar(sqlStr)
    End Function

    ''' <summary>
    ''' Internal names are compared without the N prefix in both database modes.
    ''' </summary>
    Public Function IsModelPropertyExists(ByVal InternalName As String) As Boolean
        Dim sqlStr As String = "Select Count(*) From Properties Where InternalName = '" & VB.Replace(InternalName, "'", "''") & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(sqlStr)
    End Function

    ''' <summary>
    ''' Same two-mode Unicode handling as IsModelPropertyDisplayNameExists, but against
    ''' DesignProperties.
    ''' </summary>
    Friend Function isDesignPropertyDisplayNameExists(ByVal displayName As String) As Boolean
        Dim sqlStr As String

        If MiscFunctions.UseSQLLibrary Then
            sqlStr = "Select Count(*) From DesignProperties Where DisplayName = N'" & VB.Replace(displayName, "'", "''") & "'"
        Else
            sqlStr = "Select Count(*) From DesignProperties Where DisplayName = '" & VB.Replace(displayName, "'", "''") & "'"
        End If
        Return GetBooleanValueUsingCommandExecuteScalar(sqlStr)
    End Function

    ''' <summary>
    ''' Convert.ToInt32(Nothing) returns 0, so a failed query and an empty result both give 0. A
    ''' DBNull or non-numeric result throws inside Convert and is also caught as 0.
    ''' </summary>
    Private Function GetIntegerValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Integer
        Dim oResult As Object

        oResult = GetValueUsingCommandExecuteScalar(sqlCommandText)

        Try
            Return Convert.ToInt32(oResult)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Nothing, from no row or a failed query, becomes an empty string. A DBNull value also ends up
    ''' empty, because its ToString is empty. Other values are trimmed.
    ''' </summary>
    Private Function GetStringValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As String

        Dim oResult As Object
        oResult = GetValueUsingCommandExecuteScalar(sqlCommandText)

        If oResult Is Nothing Then
            Return String.Empty
        Else
            Return oResult.ToString.Trim
        End If

    End Function

    ''' <summary>
    ''' A nonzero numeric result is True. Nothing converts to False, and results that cannot be
    ''' converted are caught and returned as False.
    ''' </summary>
    Private Function GetBooleanValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Boolean

        Dim oResult As Object
        oResult = GetValueUsingCommandExecuteScalar(sqlCommandText)

        Try
            Return Convert.ToBoolean(oResult)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, or Nothing when there are no rows.
    ''' Any exception is swallowed and reported as Nothing. The command runs on oConn without a
    ''' transaction and is disposed in Finally on both paths.
    ''' </summary>
    Private Function GetValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Object
        Dim Comm As OleDbCommand = Nothing
        Dim RecordCount As Object

        Try
            Comm = New OleDbCommand(sqlCommandText, oConn)
            RecordCount = Comm.ExecuteScalar()
            Return RecordCount
        Catch ex As Exception
            RecordCount = Nothing
            Return RecordCount
        Finally
            If Not Comm Is Nothing Then Comm.Dispose()
            Comm = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Passes the unit-type question straight to mvarHyDrawGenData.
    ''' </summary>
    Public Function GetCurrentDataUnitType() As EnumUnitType
        GetCurrentDataUnitType = mvarHyDrawGenData.GetCurrentDataUnitType()
    End Function
    ''' <summary>
    ''' Builds the recent-values list for a property. Yes/No properties always get the localized Yes
    ''' and No pair. Other properties get column 0 of GetModelPropertyValues, and any error from
    ''' that call leads to Nothing. When there are more than five values and the property has no
    ''' master list, only the last five are kept.
    ''' </summary>
    Public Function GetPropertyHistoryList(ByVal PropInternalName As String, ByVal oProperties As DataTable) As String()

        If IsYesNoProperty(PropInternalName) Then
            ' lst(1) declares an upper bound of 1, which gives two elements.
            Dim lst(1) As String
            lst(0) = oResManager.GetString("Yes")
            lst(1) = oResManager.GetString("No")

            GetPropertyHistoryList = lst
            Exit Function

        End If

        Dim oSelectionPropValues As DataTable = Nothing

        Try
            oSelectionPropValues = GetModelPropertyValues(PropInternalName, oProperties)
        Catch ex As Exception

        End Try

        If Not oSelectionPropValues Is Nothing Then

            Dim startIndex As Integer = 0
            Dim maxListCount As Integer = oSelectionPropValues.Rows.Count

            ' With eight rows and no master list, startIndex becomes 3, so rows 3 to 7 are kept.
            ' With five rows or fewer, or with a master list, every row is kept.
            If maxListCount > 5 Then
                If IsPRopertyHasMasterList(PropInternalName) = False Then
                    startIndex = maxListCount - 5
                End If
            End If

            If oSelectionPropValues.Rows.Count > 0 Then
                ' The upper bound maxListCount - (startIndex + 1) sizes the array to exactly the
                ' copied rows. For example, 8 - (3 + 1) = 4 gives five slots.
                Dim PropertyList(maxListCount - (startIndex + 1)) As String
                Dim pos As Integer = 0
                For cnt As Integer = startIndex To maxListCount - 1
                    PropertyList(pos) = CStr(oSelectionPropValues.Rows(cnt)(0))
                    pos += 1

                Next
                GetPropertyHistoryList = PropertyList
                Exit Function
            Else
                GetPropertyHistoryList = Nothing
                Exit Function
            End If

        Else
            GetPropertyHistoryList = Nothing
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Unlike GetPropertyHistoryList, the Yes/No test uses the PropertyDataType of oProperties row
    ''' 0, so oProperties must have at least one row. All values are returned, with no trimming to
    ''' the last five.
    ''' </summary>
    Public Function GetPropertySelectionList(ByVal PropInternalName As String, ByVal oProperties As DataTable) As String()
        Dim PropDataType As Integer = CInt(oProperties.Rows(0)("PropertyDataType"))
        If IsYesNoProperty(PropDataType) Then
            Dim lst(1) As String
            lst(0) = oResManager.GetString("Yes")
            lst(1) = oResManager.GetString("No")
            GetPropertySelectionList = lst
            Exit Function
        End If

        Dim oSelectionPropValues As DataTable = Nothing


        Try
            oSelectionPropValues = GetModelPropertyValues(PropInternalName, oProperties)
        Catch ex As Exception

        End Try

        If Not oSelectionPropValues Is Nothing Then

            Dim startIndex As Integer = 0
            Dim maxListCount As Integer = oSelectionPropValues.Rows.Count

            If oSelectionPropValues.Rows.Count > 0 Then
                ' startIndex stays 0 here, so the array holds one slot per row.
                Dim PropertyList(maxListCount - (startIndex + 1)) As String
                Dim pos As Integer = 0
                For cnt As Integer = startIndex To maxListCount - 1
                    PropertyList(pos) = CStr(oSelectionPropValues.Rows(cnt)(0))
                    pos += 1

                Next
                GetPropertySelectionList = PropertyList
                Exit Function
            Else
                GetPropertySelectionList = Nothing
                Exit Function
            End If

        Else
            GetPropertySelectionList = Nothing
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' IsSubSystem takes precedence: when it is set, Accessories is ignored and the symbol-based
    ''' list is loaded for subsystems. Otherwise Accessories chooses between the accessory list and
    ''' the non-subsystem symbol list. The names come from column index 1. Errors and empty tables
    ''' both return Nothing.
    ''' </summary>
    Public Function GetComponentTypeList(ByVal applicationID As Integer, ByVal Accessories As Boolean, ByVal IsSubSystem As Boolean) As String()

        Dim oComponentList As DataTable = Nothing
        Try
            If IsSubSystem Then
                oComponentList = GetComponentTypesWithSymbol(applicationID, IsSubSystem)
            Else

                If Accessories Then
                    oComponentList = GetComponentTypeAcce(applicationID)
                Else
                    oComponentList = GetComponentTypesWithSymbol(applicationID, IsSubSystem)
                End If
            End If

        Catch ex As Exception

        End Try

        If Not oComponentList Is Nothing Then
            If oComponentList.Rows.Count > 0 Then
                Dim ComList(oComponentList.Rows.Count - 1) As String
                For i As Integer = 0 To oComponentList.Rows.Count - 1
                    ComList(i) = CStr(oComponentList.Rows(i)(1))
                Next
                Return ComList
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The subfolder name is quoted by MiscFunctions.AddQuotes and must match under the given root
    ''' folder ID.
    ''' </summary>
    Private Function isDocumentSubFolderExists(ByVal SubfolderPath As String, ByVal RootFolderID As Integer) As Boolean
        Dim sqlText As String
        sqlText = "Select Count(*) From DocumentSubFolders Where FolderName = " & MiscFunctions.AddQuotes(SubfolderPath) & _
                   " And FolderID =" & RootFolderID
        Dim RecordCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlText)
        If RecordCount = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns only the FolderName column for the subfolders of one root.
    ''' </summary>
    Private Function GetSubFolders(ByVal RootFolderID As Integer) As DataTable

        Dim sqlstr As String
        sqlstr = "Select FolderName  FROM DocumentSubFolders Where FolderID =" & RootFolderID

        Return FillUsingAdapterAndReturnDataTable(sqlstr, "SubFolders")

    End Function

    ''' <summary>
    ''' Moves every document from the old subfolder ID to the new one in a single update.
    ''' </summary>
    Private Function UpdateDocumentSubFolderID(ByVal oldFSubolderID As Integer, ByVal newSubFolderID As Integer) As Boolean
        Dim sqlStr As String
        sqlStr = "Update Document set SubFolderID=" & newSubFolderID & " Where SubFolderID=" & oldFSubolderID
        Return TransactedCommandExicuteNonQuery(sqlStr)

    End Function

    ''' <summary>
    ''' Merges the subfolders of the old root into the new root. When a subfolder name already
    ''' exists under the new root, its documents are moved to the existing subfolder and the old row
    ''' is deleted. Otherwise the old row is re-parented by changing its FolderID. The outcome of
    ''' each update does not affect the result: True is returned once the loop ends.
    ''' </summary>
    Public Function ChangeRootFolder(ByVal oldFolderPath As String, ByVal newFolderPath As String) As Boolean
        Dim oldFolderId As Integer = GetDocsMainFolderID(oldFolderPath)
        Dim newFolderID As Integer = GetDocsMainFolderID(newFolderPath)

        ' The subfolder list is read once before the loop, so re-parenting rows inside the loop
        ' does not change what is iterated.
        Dim oData As DataTable = GetSubFolders(oldFolderId)

        For i As Integer = 0 To oData.Rows.Count - 1
            Dim subfolderPath As String = oData.Rows(i)(0).ToString
            If isDocumentSubFolderExists(subfolderPath, newFolderID) Then

                ' Both IDs are looked up by name before deleting, because the old ID is needed to
                ' move the documents first.
                Dim newSubFolderID As Integer = GetDocSubFolderID(subfolderPath, newFolderID)
                Dim oldSubfolderId As Integer = GetDocSubFolderID(subfolderPath, oldFolderId)
                UpdateDocumentSubFolderID(oldSubfolderId, newSubFolderID)
                DeleteDocsSubFolder(oldSubfolderId)
            Else
                Dim sqlStr As String
                sqlStr = "Update DocumentSubFolders set FolderID=" & newFolderID & " Where FolderID=" & oldFolderId & _
                         " And FolderName = " & MiscFunctions.AddQuotes(subfolderPath)
                TransactedCommandExicuteNonQuery(sqlStr)
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Links PropertyID to every non-subsystem component type of the application. When
    ''' WithpropertyID is 0, the property is appended after the highest sort key, so a maximum of 7
    ''' gives 8. Otherwise only types that already have WithpropertyID get the new property, with
    ''' that property's sort key plus one, so key 4 gives 5.
    ''' </summary>
    Public Sub AddPropertyToAllComponentTypes(ByVal ApplicationID As Integer, ByVal PropertyID As Integer, Optional ByVal WithpropertyID As Integer = 0)
        Dim oComponentTypes As DataTable = GetComponentTypesWithSymbol(ApplicationID, False)

        ' Nothing from the lookup means there is nothing to link.
        If oComponentTypes Is Nothing Then
            Return
        End If

        If oComponentTypes.Rows.Count > 0 Then

            For i As Integer = 0 To oComponentTypes.Rows.Count - 1
                If WithpropertyID = 0 Then
                    Dim maxSortKey As Integer = GetMaxSortKey(CInt(oComponentTypes.Rows(i)("ComponentTypeID")))
                    LinkPropertytoComponentType(CInt(oComponentTypes.Rows(i)("ComponentTypeID")), PropertyID, maxSortKey + 1)
                Else
                    If IsPropertyLinkedToComponentType(CInt(oComponentTypes.Rows(i)("ComponentTypeID")), WithpropertyID) Then
                        Dim proSortKey As Integer = GetModelPropertySortKey(CInt(oComponentTypes.Rows(i)("ComponentTypeID")), WithpropertyID)
                        LinkPropertytoComponentType(CInt(oComponentTypes.Rows(i)("ComponentTypeID")), PropertyID, proSortKey + 1)
                    End If
                End If


            Next

        End If

    End Sub
    ''' <summary>
    ''' Resolves both property names to IDs. An empty WithProperty leaves WithPropID at 0, which
    ''' selects the append-at-end branch of the ID overload.
    ''' </summary>
    Public Sub AddPropertyToAllComponentTypes(ByVal ApplicationID As Integer, ByVal PropertyName As String, Optional ByVal WithProperty As String = "")
        Dim PropertyID As Integer = GetPropertyID(PropertyName)
        Dim WithPropID As Integer = 0
        If WithProperty <> String.Empty Then
            WithPropID = GetPropertyID(WithProperty)
        End If
        AddPropertyToAllComponentTypes(ApplicationID, PropertyID, WithPropID)
    End Sub


    Public Shared Sub Log(ByVal str As String)
    End Sub

    ''' <summary>
    ''' Builds a document path from row columns 1 (file name), 3 (subfolder), 4 (root) and 5 (URL
    ''' flag). URLs use "/" as the separator and file paths use "\". One separator is added between
    ''' root and subfolder unless the subfolder already starts with one, and a trailing separator is
    ''' added before the file name. For example, Root, Sub and f.pdf give Root\Sub\f.pdf, or
    ''' Root/Sub/f.pdf for a URL.
    ''' </summary>
    Friend Shared Function GetDataSheetFilePath(ByVal oRowArr As DataRow) As String

        Dim oPath As String = String.Empty
        Dim oFolderPath As String = String.Empty
        Dim oFilename As String = CStr(oRowArr(1))
        Dim CategoryName As String = CStr(oRowArr(2))
        Dim SubFolder As String = CStr(oRowArr(3))
        Dim rootFoldername As String = CStr(oRowArr(4))
        Dim isUrl As Boolean = CBool(oRowArr(5))


        If Not isUrl Then
            If Not SubFolder.StartsWith("\") Then
                oFolderPath = rootFoldername & "\" & SubFolder
            Else
                oFolderPath = rootFoldername & SubFolder
            End If
            If Not oFolderPath.EndsWith("\") Then
                oFolderPath &= "\"
            End If
        Else
            If Not SubFolder.StartsWith("/") Then
                oFolderPath = rootFoldername & "/" & SubFolder
            Else
                oFolderPath = rootFoldername & SubFolder
            End If
            If Not oFolderPath.EndsWith("/") Then
                oFolderPath &= "/"
            End If

        End If

        oPath = oFolderPath & oFilename
        Return oPath

    End Function

    ''' <summary>
    ''' Creates the three display-property tables in one transaction. Each CREATE runs only if the
    ''' previous one succeeded, and any failure rolls back all of them and returns False. Column
    ''' types come from MiscFunctions.GetDataType, which maps the generic type names for the
    ''' database in use. If the transaction cannot be started, the method returns False before any
    ''' DDL runs.
    ''' </summary>
    Public Function UpdateDatabaseForDisplayProperties() As Boolean
        Dim sqlText As String = "CREATE TABLE DisplayProperties (PropertyID " & MiscFunctions.GetDataType("COUNTER") & _
                                " CONSTRAINT PrimaryKey PRIMARY KEY, InternalName " & MiscFunctions.GetDataType("TEXT(100)") & _
                                " UNIQUE, DisplayName " & MiscFunctions.GetDataType("TEXT(100)") & ")"
        Dim trans As OleDbTransaction = Nothing
        Try
            trans = oConn.BeginTransaction()
        Catch ex As Exception
            Return False
        End Try

        ' DisplayProperties uses an auto-number key and a UNIQUE InternalName, which the seeding
        ' code relies on to read new IDs back.
        If CommandExicuteNonQuery(sqlText, trans) Then
            ' DisplayPropertyInfo holds one formatting row per display property: prefix, suffix,
            ' unit flag and index.
            sqlText = "CREATE TABLE DisplayPropertyInfo (DisplayPropID " & MiscFunctions.GetDataType("long") & _
                                ", PropertyID " & MiscFunctions.GetDataType("long") & _
                                ", isDesignProperty " & MiscFunctions.GetDataType("LOGICAL") & _
                                ", Prefix " & MiscFunctions.GetDataType("TEXT(20)") & _
                                ", Suffix " & MiscFunctions.GetDataType("TEXT(20)") & _
                                ", ShowUnit " & MiscFunctions.GetDataType("LOGICAL") & _
                                ", PropIndex " & MiscFunctions.GetDataType("Integer") & " )"

            If CommandExicuteNonQuery(sqlText, trans) Then
                ' ComponentDisplayProperties links display properties to component types with a
                ' visibility flag.
                sqlText = "CREATE TABLE ComponentDisplayProperties (ComponentTypeID " & MiscFunctions.GetDataType("long") & _
                    ", PropertyID  " & MiscFunctions.GetDataType("long") & _
                    ", isVisible " & MiscFunctions.GetDataType("LOGICAL") & ")"
                If CommandExicuteNonQuery(sqlText, trans) Then
                    ' Seeding runs after the commit, outside the transaction. The method returns
                    ' False if seeding fails, though rows already added are not removed.
                    trans.Commit()
                    trans.Dispose()

                    ' Model properties are seeded before design properties. A failure in the model
                    ' pass stops the method before the design pass.
                    If Not AddDisplayPropertiesForModelProperty() Then Return False
                    Return AddDisplayPropertiesForDesignProperty()
                Else
                    trans.Rollback()
                    trans.Dispose()

                    Return False
                End If

            Else

                trans.Rollback()
                trans.Dispose()
                Return False
            End If
        Else
            trans.Rollback()
            trans.Dispose()
            Return False
        End If

    End Function

    ''' <summary>
    ''' For each displayable design property, adds a DisplayProperties row with the same names,
    ''' reads back its ID, adds an info row with empty prefix and suffix and index 1, and links it
    ''' as visible to every component type that has the property. The first failure returns False
    ''' and leaves earlier rows in place. An empty property table returns True.
    ''' </summary>
    Private Function AddDisplayPropertiesForDesignProperty() As Boolean
        Dim ProDt As DataTable = GetDisplayableDesignProperties()

        For Each row As DataRow In ProDt.Rows
            Dim PropID As Integer = CInt(row("PropertyID"))
            Dim PropInternalName As String = CStr(row("InternalName"))
            Dim PropDisplayName As String = CStr(row("DisplayName"))
            Dim PropDataType As Integer = CInt(row("PropertyDataType"))
            Dim IsYesNo As Boolean = False
            If PropDataType = CInt(EnumPropertyDataType.YesNo) Then
                IsYesNo = True
            End If

            If AddDisplayProperty(PropDisplayName, PropInternalName) = True Then
                ' The new ID is read back by internal name, which is UNIQUE in DisplayProperties.
                Dim displayPropID As Integer = GetDisplayPropertyIDByInternalName(PropInternalName)

                ' The third argument is True here and False in the model-property pass. IsYesNo
                ' fills the sixth position, the ShowUnit slot in the eight-argument overload.
                If AddDisplayPropertyInfo(displayPropID, PropID, True, String.Empty, String.Empty, IsYesNo, 1) = True Then
                    Dim ComponetNames As DataTable = GetComponentsWithDesignProperty(PropID)

                    For Each Component As DataRow In ComponetNames.Rows
                        Dim compoentTypeID As Integer = CInt(Component("ComponentTypeId"))
                        If AddComponentDisplayProperty(displayPropID, compoentTypeID, True) = False Then
                            Return False
                        End If
                    Next
                Else
                    Return False
                End If

            Else
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Mirrors the design-property pass, with three differences: the properties come from
    ''' GetDisplayableModelProperties, component types come from GetComponentsWithProperty, and the
    ''' info row is marked as not a design property.
    ''' </summary>
    Private Function AddDisplayPropertiesForModelProperty() As Boolean
        Dim ProDt As DataTable = GetDisplayableModelProperties()

        For Each row As DataRow In ProDt.Rows
            Dim PropID As Integer = CInt(row("PropertyID"))
            Dim PropInternalName As String = CStr(row("InternalName"))
            Dim PropDisplayName As String = CStr(row("DisplayName"))
            Dim PropDataType As Integer = CInt(row("PropertyDataType"))
            Dim IsYesNo As Boolean = False
            If PropDataType = CInt(EnumPropertyDataType.YesNo) Then
                IsYesNo = True
            End If

            If AddDisplayProperty(PropDisplayName, PropInternalName) = True Then
                Dim displayPropID As Integer = GetDisplayPropertyIDByInternalName(PropInternalName)

                If AddDisplayPropertyInfo(displayPropID, PropID, False, String.Empty, String.Empty, IsYesNo, 1) = True Then
                    Dim ComponetNames As DataTable = GetComponentsWithProperty(PropID)

                    For Each Component As DataRow In ComponetNames.Rows
                        Dim compoentTypeID As Integer = CInt(Component("ComponentTypeId"))
                        If AddComponentDisplayProperty(displayPropID, compoentTypeID, True) = False Then
                            Return False
                        End If
                    Next
                Else
                    Return False
                End If

            Else
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns every display property, ordered by display name.
    ''' </summary>
    Public Function GetDisplayProperties() As DataTable
        Dim sqlText As String = "Select * FROM DisplayProperties order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(sqlText, "DisplayProperties")

    End Function

    ''' <summary>
    ''' Removes the link for a single component type and display property pair.
    ''' </summary>
    Public Function DeleteDisplayPropertyCompTypelink(ByVal compTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim sqlStr As String = "Delete From ComponentDisplayProperties Where ComponentTypeID = " & compTypeID & " and PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(sqlStr)

    End Function

    ''' <summary>
    ''' Removes the display property from every component type at once, for example before deleting
    ''' it.
    ''' </summary>
    Public Function DeleteDisplayPropertyCompTypelink(ByVal propertyID As Integer) As Boolean
        Dim sqlStr As String = "Delete From ComponentDisplayProperties Where PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(sqlStr)

    End Function

    ''' <summary>
    ''' Joins the two tables through the WHERE clause on PropertyId. The returned PropertyID is
    ''' therefore the display property ID, alongside its names and the per-type visibility.
    ''' </summary>
    Public Function GetComponentDisplayProperties(ByVal comTypeId As Integer) As DataTable
        Dim sqlText As String = "Select ComponentDisplayProperties.PropertyID, InternalName,DisplayName,ComponentDisplayProperties.IsVisible FROM DisplayProperties, ComponentDisplayProperties Where ComponentDisplayProperties.ComponentTypeId=" & comTypeId
        sqlText &= " and ComponentDisplayProperties.PropertyId=DisplayProperties.PropertyId order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(sqlText, "ComponetDisplayProperties")
    End Function
    ''' <summary>
    ''' An unknown display name gives 0, because the integer wrapper converts Nothing to 0.
    ''' </summary>
    Public Function GetDisplayPropertyID(ByVal displayName As String) As Integer
        Dim sqlStr As String
        If MiscFunctions.UseSQLLibrary Then
            sqlStr = "Select PropertyID From DisplayProperties Where DisplayName = N'" & VB.Replace(displayName, "'", "''") & "'"
        Else
            sqlStr = "Select PropertyID From DisplayProperties Where DisplayName = '" & VB.Replace(displayName, "'", "''") & "'"
        End If

        Return GetIntegerValueUsingCommandExecuteScalar(sqlStr)
    End Function
    ''' <summary>
    ''' An unknown display name gives an empty string.
    ''' </summary>
    Public Function GetDisplayPropertyInternalName(ByVal displayName As String) As String
        Dim sqlstr As String
        If MiscFunctions.UseSQLLibrary Then
            sqlstr = "Select InternalName From DisplayProperties where DisplayName =N'" & VB.Replace(displayName, "'", "''") & "'"
        Else
            sqlstr = "Select InternalName From DisplayProperties where DisplayName ='" & VB.Replace(displayName, "'", "''") & "'"
        End If
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function

    ''' <summary>
    ''' Looks the row up by internal name, with no N prefix in either database mode.
    ''' </summary>
    Public Function GetDisplayPropertyDisplayName(ByVal InternalName As String) As String
        Dim sqlstr As String = "Select DisplayName From DisplayProperties where  InternalName='" & VB.Replace(InternalName, "'", "''") & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)

    End Function

    ''' <summary>
    ''' The parameter order differs from the column order: ComponentTypeID is inserted first and
    ''' displayPropID goes into PropertyID. This overload runs inside the caller's transaction, and
    ''' MiscFunctions.GetBooleanValue renders the flag for the database in use.
    ''' </summary>
    Public Function LinkDisplayPropertyToComponent(ByVal displayPropID As Integer, ByVal ComponentTypeID As Integer, ByVal isVisible As Boolean, ByVal oTrans As OleDbTransaction) As Object
        Dim sqlstr As String = "Insert Into ComponentDisplayProperties(ComponentTypeID,PropertyID,isVisible) Values(" & ComponentTypeID & "," & displayPropID & "," & MiscFunctions.GetBooleanValue(isVisible) & ")"
        Return TransactedCommandExicuteNonQuery(sqlstr, oTrans)
    End Function

    ''' <summary>
    ''' Same insert as the transaction overload, but run through TransactedCommandExicuteNonQuery
    ''' without a caller transaction.
    ''' </summary>
    Public Function LinkDisplayPropertyToComponent(ByVal displayPropID As Integer, ByVal ComponentTypeID As Integer, ByVal isVisible As Boolean) As Object
        Dim sqlstr As String = "Insert Into ComponentDisplayProperties(ComponentTypeID,PropertyID,isVisible) Values(" & ComponentTypeID & "," & displayPropID & "," & MiscFunctions.GetBooleanValue(isVisible) & ")"
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function
    ''' <summary>
    ''' Issues the same insert as LinkDisplayPropertyToComponent without a caller transaction. The
    ''' seeding passes use it for each component link.
    ''' </summary>
    Public Function AddComponentDisplayProperty(ByVal displayPropID As Integer, ByVal ComponentTypeID As Integer, ByVal isVisible As Boolean) As Object
        Dim sqlstr As String = "Insert Into ComponentDisplayProperties(ComponentTypeID,PropertyID,isVisible) Values(" & ComponentTypeID & "," & displayPropID & "," & MiscFunctions.GetBooleanValue(isVisible) & ")"
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function

    ''' <summary>
    ''' Inserts one formatting row inside the caller's transaction. Prefix and Suffix are quoted by
    ''' MiscFunctions.AddQuotes, with an N prefix under the SQL library so Unicode text is kept.
    ''' Both Boolean flags go through MiscFunctions.GetBooleanValue.
    ''' </summary>
    Public Function AddDisplayPropertyInfo(ByVal displayPropID As Integer, _
                                            ByVal PropertyID As Integer, _
                                            ByVal isDesignProp As Boolean, _
                                            ByVal Prefix As String, _
                                            ByVal Suffix As String, _
                                            ByVal ShowUnit As Boolean, _
                                            ByVal PropIndex As Integer, _
                                            ByVal oTrans As OleDbTransaction) As Object
        Dim sqlstr As String
        If MiscFunctions.UseSQLLibrary Then
            sqlstr = "Insert Into DisplayPropertyInfo(DisplayPropID,PropertyID,isDesignProperty,Prefix,Suffix,ShowUnit,PropIndex) " & _
                      "Values(" & displayPropID & "," & PropertyID & "," & MiscFunctions.GetBooleanValue(isDesignProp) & ",N" & MiscFunctions.AddQuotes(Prefix) & _
                      ",N" & MiscFunctions.AddQuotes(Suffix) & "," & MiscFunctions.GetBooleanValue(ShowUnit) & "," & PropIndex & ")"
        Else
            sqlstr = "Insert Into DisplayPropertyInfo(DisplayPropID,PropertyID,isDesignProperty,Prefix,Suffix,ShowUnit,PropIndex) " & _
                      "Values(" & displayPropID & "," & PropertyID & "," & MiscFunctions.GetBooleanValue(isDesignProp) & "," & MiscFunctions.AddQuotes(Prefix) & _
                      "," & MiscFunctions.AddQuotes(Suffix) & "," & MiscFunctions.GetBooleanValue(ShowUnit) & "," & PropIndex & ")"
        End If

        Return TransactedCommandExicuteNonQuery(sqlstr, oTrans)
    End Function

End Class
