Imports HyDraw.AutocadUtility
Imports HyDrawLibraryManager.Utility
Imports HyDrawLibraryManager.AddGeometry.AddGeometry
Imports HyDrawLibraryManager.AddGeometry.Combinations
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports HyDrawLibraryManager.AddGeometry

Partial Public Class ComponentData
    Implements IDisposable

#Region "Documents"
    ''' <summary>
    ''' Resolves or creates the description, then the main folder, then the subfolder, in that
    ''' order, because the subfolder lookup needs the main folder id. It then inserts the document
    ''' row. Apostrophes in FileName are doubled, so "O'Neil.pdf" is stored as "O''Neil.pdf" in the
    ''' literal. The result is that of the final insert only; the three get-or-create calls report
    ''' no failure of their own.
    ''' </summary>
    Public Function InsertDocuments(ByVal FileName As String, ByVal description As String, ByVal subFolder As String, ByVal mainFolder As String, isWebFolder As Boolean) As Boolean
        Dim mainFolderID As Integer
        Dim DescriptionID As Integer
        Dim SubFolderId As Integer
        FileName = FileName.Replace("'", "''")

        DescriptionID = InsertDocsDescription(description)
        mainFolderID = InsertDocsMainFolder(mainFolder, isWebFolder)
        SubFolderId = InsertDocsSubFolder(subFolder, mainFolderID)
        Dim sql As String
        ' The SQL library gets an N-prefixed literal so the file name is sent as Unicode text; the
        ' other backend gets a plain quoted literal.
        If UseSQLLibrary Then
            sql = "Insert Into Document(FileName,DescriptionID,SubFolderId) Values(N'" & FileName & "'," & DescriptionID & "," & SubFolderId & ")"
        Else
            sql = "Insert Into Document(FileName,DescriptionID,SubFolderId) Values('" & FileName & "'," & DescriptionID & "," & SubFolderId & ")"
        End If
        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Get-or-create: a returned id of 0 is taken to mean the description is not stored yet. The id
    ''' is always read again after the insert attempt, so the caller gets 0 if the insert did not
    ''' produce a matching row.
    ''' </summary>
    Public Function InsertDocsDescription(ByVal description As String) As Integer
        Dim descriptionID As Integer
        Dim sql As String
        descriptionID = GetDocsDescriptionId(description)
        If descriptionID = 0 Then
            sql = "Insert Into DocumentDescription(Description) Values(?)"
            TransactedParameterizedNonQuery(sql, description)
        End If
        descriptionID = GetDocsDescriptionId(description)
        Return descriptionID
    End Function
    ''' <summary>
    ''' Changes only the row that matches both the accessory id and the owning model code id. Qty
    ''' defaults to 1 when omitted.
    ''' </summary>
    Public Function UpdateAccessoryQty(modelCodeID As Integer, AccessoryID As Integer, Optional Qty As Integer = 1) As Boolean
        Dim sql As String
        sql = "Update ComponentAccessories set Qty = " & Qty & " where AccessoryModelCodeID = " & AccessoryID & " and ModelCodeID = " & modelCodeID
        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Parameters are bound by position, so the new text must come before the old text to match the
    ''' Set and Where placeholders. Every row whose Description equals the old text is renamed.
    ''' </summary>
    Public Function UpdateDocsDescription(ByVal oldDescription As String, ByVal description As String) As Boolean
        Dim sql As String

        sql = "Update DocumentDescription Set Description = ? where Description = ?"
        Return TransactedParameterizedNonQuery(sql, description, oldDescription)
    End Function
    Public Function DeleteDocsDescription(ByVal description As String) As Boolean
        Dim sql As String
        sql = "Delete from DocumentDescription where Description = ?"
        Return TransactedParameterizedNonQuery(sql, description)
    End Function

    ''' <summary>
    ''' Runs through the scalar helper instead of the transacted non-query path, so the Boolean
    ''' returned is whatever GetBooleanValueUsingCommandExecuteScalar derives from the delete.
    ''' </summary>
    Public Function DeleteDocsRootFolder(ByVal FolderID As Integer) As Boolean
        Dim sql As String
        sql = "Delete from DocumentMainFolders Where FolderID=" & FolderID
        Return GetBooleanValueUsingCommandExecuteScalar(sql)
    End Function
    Public Function DeleteDocsSubFolder(ByVal ID As Integer) As Boolean
        Dim sql As String
        sql = "Delete from DocumentSubFolders Where SubFolderID=" & ID
        Return GetBooleanValueUsingCommandExecuteScalar(sql)
    End Function
    ''' <summary>
    ''' Resolves the path to an id first. An unknown path gives 0, and the delete then targets
    ''' FolderID 0.
    ''' </summary>
    Public Function DeleteDocsRootFolder(ByVal mainFolderPath As String) As Boolean
        Dim sql As String
        Dim mainFolderID As Integer
        mainFolderID = GetDocsMainFolderID(mainFolderPath)
        sql = "Delete from DocumentMainFolders Where FolderID=" & mainFolderID
        Return GetBooleanValueUsingCommandExecuteScalar(sql)
    End Function

    ''' <summary>
    ''' Get-or-create keyed on the folder path, the same pattern as InsertDocsDescription. The path
    ''' is passed through EscapeSqlText before being placed in the literal, and the web flag is
    ''' converted by GetBooleanValue into the form the backend stores.
    ''' </summary>
    Public Function InsertDocsMainFolder(ByVal mainFolderPath As String, isWebFolder As Boolean) As Integer
        Dim mainFolderID As Integer
        Dim sql As String

        mainFolderID = GetDocsMainFolderID(mainFolderPath)
        If mainFolderID = 0 Then
            sql = "Insert into DocumentMainFolders(FolderPath,isWebFolder) Values('" & EscapeSqlText(mainFolderPath) & "'," & GetBooleanValue(isWebFolder) & ")"
            TransactedCommandExicuteNonQuery(sql)
        End If
        mainFolderID = GetDocsMainFolderID(mainFolderPath)
        Return mainFolderID

    End Function
    Public Function UpdateDocsMainFolder(OldFolderPath As String, ByVal NewFolderPath As String) As Boolean
        Dim sql As String
        Dim eFolderPathId As Integer

        eFolderPathId = GetDocsMainFolderID(OldFolderPath)
        ' For an Integer, comparing with Nothing compares with 0, so this skips the update when
        ' the old path has no stored id.
        If eFolderPathId <> Nothing Then
            ' Matches on the path rather than the id, so every row holding the old path is
            ' renamed.
            sql = "Update DocumentMainFolders Set FolderPath = ? where FolderPath = ?"
            Return TransactedParameterizedNonQuery(sql, NewFolderPath, OldFolderPath)
        End If
        Return False

    End Function
    ''' <summary>
    ''' Subfolders are keyed by name together with their main folder id. The same folder name under
    ''' two different roots therefore gets two separate rows.
    ''' </summary>
    Public Function InsertDocsSubFolder(ByVal SubFolder As String, ByVal mainFolderID As Integer) As Integer
        Dim SubFolderID As Integer
        Dim sql As String
        SubFolderID = GetDocSubFolderID(SubFolder, mainFolderID)
        If SubFolderID = 0 Then
            sql = "Insert into DocumentSubFolders(FolderName,FolderID) Values('" & EscapeSqlText(SubFolder) & "'," & mainFolderID & ")"
            TransactedCommandExicuteNonQuery(sql)
        End If
        SubFolderID = GetDocSubFolderID(SubFolder, mainFolderID)
        Return SubFolderID
    End Function
#End Region

    ''' <summary>
    ''' Runs on a transaction the caller owns and neither commits nor rolls it back. An
    ''' OleDbException becomes False, so the caller decides whether to roll back; other exception
    ''' types propagate.
    ''' </summary>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal oledbtrans As OleDbTransaction) As Boolean
        Dim isSavedSuccessfully As Boolean
        Dim sqlCommand As OleDbCommand
        Try
            sqlCommand = New OleDbCommand(sqlCommandText, oConn)
            sqlCommand.Transaction = oledbtrans
            sqlCommand.ExecuteNonQuery()
            isSavedSuccessfully = True
        Catch oleDBexp As OleDbException
            isSavedSuccessfully = False
        End Try
        Return isSavedSuccessfully
    End Function
    ''' <summary>
    ''' Opens the shared connection if it is closed and wraps the single statement in its own
    ''' transaction, which is committed on success. The optional ByRef arguments only change how an
    ''' OleDbException is handled. They take effect only when displayName is non-empty and dataType
    ''' is non-zero.
    ''' </summary>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String, Optional ByRef displayName As String = "", Optional ByRef dataType As Integer = 0, Optional ByRef maxLength As Integer = 0) As Boolean
        Dim isSavedSuccessfully As Boolean
        Dim sqlCommand As OleDbCommand
        Dim trans As OleDbTransaction = Nothing
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            trans = oConn.BeginTransaction()
            sqlCommand = New OleDbCommand(sqlCommandText, oConn)
            sqlCommand.Transaction = trans

            sqlCommand.ExecuteNonQuery()
            trans.Commit()
            trans.Dispose()
            isSavedSuccessfully = True
        Catch oleDBexp As OleDbException
            If Not String.IsNullOrEmpty(displayName) Then
                If dataType <> 0 Then
                    ' Either of these two codes shows a message built from displayName and
                    ' maxLength, then falls through to the rollback below and returns False.
                    If oleDBexp.ErrorCode = -2147217833 OrElse oleDBexp.ErrorCode = -2147217913 Then
                        MsgBox(oResManager.GetString("TextLengthOf") & displayName & oResManager.GetString("ExceedsTheCharacterLimitOf") & maxLength & oResManager.GetString("Characters"), , oResManager.GetString("SaveToLibrary"))
                    ElseIf oleDBexp.ErrorCode = -2147217900 Then
                        trans.Rollback()
                        trans.Dispose()
                        Return True
                    End If
                End If
            End If
            ' trans is still Nothing if Open or BeginTransaction threw, so it is only rolled back
            ' once it exists.
            If trans IsNot Nothing Then
                trans.Rollback()
                trans.Dispose()
            End If
            isSavedSuccessfully = False
        End Try
        Return isSavedSuccessfully
    End Function

    ''' <summary>
    ''' Each value is bound in order to the next positional "?" placeholder as VarWChar, and a
    ''' Nothing value is sent as an empty string. The number of values must match the number of
    ''' placeholders in the text. Like the overload above, it opens the connection if needed and
    ''' commits its own transaction.
    ''' </summary>
    Private Function TransactedParameterizedNonQuery(ByVal sqlCommandText As String, ByVal ParamArray values() As String) As Boolean
        Dim trans As OleDbTransaction = Nothing
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            trans = oConn.BeginTransaction()
            Using sqlCommand As New OleDbCommand(sqlCommandText, oConn, trans)
                For Each value As String In values
                    sqlCommand.Parameters.Add("?", OleDbType.VarWChar).Value = If(value, String.Empty)
                Next
                sqlCommand.ExecuteNonQuery()
            End Using
            trans.Commit()
            trans.Dispose()
            Return True
        Catch oleDBexp As OleDbException
            If trans IsNot Nothing Then
                trans.Rollback()
                trans.Dispose()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same behaviour as the transaction-taking overload of TransactedCommandExicuteNonQuery: it
    ''' runs on the caller's transaction and leaves commit and rollback to the caller.
    ''' </summary>
    Private Function CommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal oledbtrans As OleDbTransaction) As Boolean
        Dim isSavedSuccessfully As Boolean
        Dim sqlCommand As OleDbCommand
        Try
            sqlCommand = New OleDbCommand(sqlCommandText, oConn)
            sqlCommand.Transaction = oledbtrans
            sqlCommand.ExecuteNonQuery()
            isSavedSuccessfully = True
        Catch oleDBexp As OleDbException
            isSavedSuccessfully = False
        End Try
        Return isSavedSuccessfully
    End Function

    ''' <summary>
    ''' Saves each accessory in turn through SaveAccessory, which may prompt the user once per item.
    ''' The return value is False in every case, even after a successful save, and a Nothing or
    ''' empty collection saves nothing.
    ''' </summary>
    Public Function SaveAccessories(ByVal oAccesris As HyDrawSystem.Accessories, ByVal Application As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Boolean
        If Not oAccesris Is Nothing Then
            If oAccesris.Count > 0 Then
                Dim AccesryItem As HyDrawSystem.Accessory
                For Each AccesryItem In oAccesris
                    SaveAccessory(AccesryItem, Application, UnitType)
                Next
            End If
        End If
        Return False
    End Function
    Public Sub SaveAccessory(ByVal Accesry As HyDrawSystem.Accessory, ByVal Application As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType)
        Dim ApplicationID As Integer
        ApplicationID = mvarHyDrawGenData.GetApplicationID(Application)

        ' ModelData is held as Object, so PropertyCount, Item and Value below are resolved
        ' late-bound at run time.
        Dim tempProp As Object = Accesry.ModelData

        Dim ModelCodeID As Integer
        Dim ComponentTypeID As Integer
        Dim errorStr As String = String.Empty
        ' With one property or none, validation and the model code lookup are skipped. ModelCodeID
        ' then stays 0 and the accessory goes down the insert path.
        If tempProp.PropertyCount > 1 Then
            Try
                ' Or is not short-circuiting, so all four properties are read. A missing property
                ' throws and is reported through the catch with the same blank-field message.
                If tempProp.Item("Manufacturer").Value = String.Empty Or tempProp.Item("Description").Value = String.Empty Or tempProp.Item("ModelCode").Value = String.Empty Or tempProp.Item("BaseModel").Value = String.Empty Then
                    MsgBox(oResManager.GetString("ModelCodeModelFamilyManufacturerAndDescriptionCanNotBeBlank"), , oResManager.GetString("SaveToLibrary"))
                    Exit Sub
                End If
            Catch Ex As Exception
                MsgBox(oResManager.GetString("ModelCodeModelFamilyManufacturerAndDescriptionCanNotBeBlank"), , oResManager.GetString("SaveToLibrary"))
                Exit Sub
            End Try

            ModelCodeID = getModelCodeIDbyModelCode(tempProp.Item("ModelCode").Value)
        End If

        ComponentTypeID = GetCompTypeIDFromCompType(Accesry.ComponentType, ApplicationID)
        ' A non-zero id means the model code already exists, so the user must confirm before the
        ' stored data is overwritten. Answering No leaves the library unchanged.
        If ModelCodeID <> 0 Then
            If MsgBox(tempProp.Item("ModelCode").Value & " " & oResManager.GetString("AlreadyExistsDoYouWantToOverwrite"), MsgBoxStyle.YesNo, oResManager.GetString("SaveToLibrary")) = MsgBoxResult.Yes Then
                If Not UpdateComponentData(tempProp, ModelCodeID, errorStr, UnitType, False) Then
                    MsgBox(errorStr, , oResManager.GetString("SaveToLibrary"))
                End If
            Else
                Exit Sub
            End If
        Else
            InsertCompData(tempProp, ComponentTypeID, ApplicationID, UnitType, False)
        End If
    End Sub

    ''' <summary>
    ''' Wraps the single component type and manufacturer into one-element arrays and forwards to the
    ''' array overload.
    ''' </summary>
    Public Function GetModelsLinkedByModelFamily(ByVal ComponentTypeId As Integer, ByVal manufacturer As String, ByVal BaseModel As String, ByVal SearchCriteria() As String, ApplicationID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType, ByVal SearchCondition() As String) As DataTable
        Dim manufactureres() As String
        Dim ComponentTypeIds() As Integer
        manufactureres = New String() {manufacturer}
        ComponentTypeIds = New Integer() {ComponentTypeId}
        Return GetModelsLinkedByModelFamily(ComponentTypeIds, manufactureres, BaseModel, SearchCriteria, ApplicationID, UnitType, SearchCondition)
    End Function
    ''' <summary>
    ''' Wraps the single manufacturer into a one-element array and forwards to the array overload.
    ''' </summary>
    Public Function GetModelsLinkedByModelFamily(ByVal ComponentTypeIds() As Integer, ByVal manufacturer As String, ByVal BaseModel As String, ByVal SearchCriteria() As String, ApplicationID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType, ByVal SearchCondition() As String) As DataTable
        Dim manufactureres() As String
        manufactureres = New String() {manufacturer}
        Return GetModelsLinkedByModelFamily(ComponentTypeIds, manufactureres, BaseModel, SearchCriteria, ApplicationID, UnitType, SearchCondition)
    End Function
    ''' <summary>
    ''' Builds one query over Components joined to manufacturer. Filters are appended only for the
    ''' inputs that are present: the linked model code ids, the manufacturers, the component types
    ''' and the base model. It returns Nothing when there is no match.
    ''' </summary>
    Public Function GetModelsLinkedByModelFamily(ByVal ComponentTypeId() As Integer, ByVal manufacturers() As String, ByVal BaseModel As String, ByVal SearchCriteria() As String, ApplicationID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType, ByVal SearchCondtition() As String) As DataTable
        Dim ModelCodes As String = String.Empty
        Dim osql As String
        Dim oRetTable As DataTable
        Dim tempTable As DataTable
        Dim rowIndex As Integer

        osql = "SELECT ModelCodeID, ModelCode, Manufacturer, Description,ComponentTypeId"
        osql = osql & " FROM Components, manufacturer"
        osql = osql & " WHERE Manufacturer.ManufacturerID = Components.ManufacturerID "

        ' The ids returned here become an IN list. With ids 5 and 9 and a single type 3, the
        ' suffix is " and ModelCodeID IN (5,9) and ComponentTypeId = 3". If no ids come back, the
        ' id filter is left out entirely.
        tempTable = GetLinkedModelCodeIDByModelFamily(BaseModel)

        If tempTable.Rows.Count <> 0 Then
            ModelCodes &= " and ModelCodeID IN ("
            For rowIndex = 0 To tempTable.Rows.Count - 1
                If rowIndex = 0 Then
                    ModelCodes &= tempTable.Rows(rowIndex).Item(0)
                Else
                    ModelCodes &= "," & tempTable.Rows(rowIndex).Item(0)
                End If
            Next
            ModelCodes = ModelCodes & ")"
        End If

        ' A single blank manufacturer adds no manufacturer filter, and an empty array adds none
        ' either. Two or more manufacturers produce an IN list.
        If manufacturers.Length = 1 Then
            If manufacturers(0).Trim() <> String.Empty Then
                If UseSQLLibrary Then
                    osql = osql & " and manufacturer.Manufacturer=N'" & manufacturers(0).Replace("'", "''") & "'"
                Else
                    osql = osql & " and manufacturer.Manufacturer='" & manufacturers(0).Replace("'", "''") & "'"
                End If

            End If
        ElseIf manufacturers.Length > 1 Then
            If UseSQLLibrary Then
                osql = osql & " and manufacturer.Manufacturer IN (N'" & manufacturers(0).Replace("'", "''") & "'"
            Else
                osql = osql & " and manufacturer.Manufacturer IN ('" & manufacturers(0).Replace("'", "''") & "'"

            End If

            For i = 1 To manufacturers.Length - 1
                If UseSQLLibrary Then
                    osql = osql & ",N'" & manufacturers(i).Replace("'", "''") & "'"
                Else
                    osql = osql & ",'" & manufacturers(i).Replace("'", "''") & "'"
                End If

            Next i
            osql = osql & ")"
        End If

        If ComponentTypeId.Length = 1 Then
            ModelCodes &= " and ComponentTypeId = " & ComponentTypeId(0)
        ElseIf ComponentTypeId.Length > 1 Then
            ModelCodes &= " and ComponentTypeId IN (" & ComponentTypeId(0)
            For i = 1 To ComponentTypeId.Length - 1
                ModelCodes &= "," & ComponentTypeId(i)
            Next
            ModelCodes = ModelCodes & ")"
        End If

        ' The base model condition is added on top of the linked id list, so a row must satisfy
        ' both.
        If BaseModel <> String.Empty Then
            If UseSQLLibrary Then
                ModelCodes = ModelCodes & " and BaseModel = N'" & BaseModel.Replace("'", "''") & "'"
            Else
                ModelCodes = ModelCodes & " and BaseModel = '" & BaseModel.Replace("'", "''") & "'"
            End If
        End If
        If ModelCodes <> String.Empty Then
            osql = osql & ModelCodes
        End If

        oRetTable = FillUsingAdapterAndReturnDataTable(osql, "ComponentData")
        If oRetTable Is Nothing Then Return Nothing
        If oRetTable.Rows.Count = 0 Then Return Nothing

        If SearchCriteria IsNot Nothing Then AddSearchProperties(oRetTable, SearchCriteria, UnitType, SearchCondtition, False, "")
        ' ModelCodeID, the first column, is dropped only after AddSearchProperties has run on the
        ' full table.
        oRetTable.Columns.RemoveAt(0)
        Return oRetTable
    End Function

    Private Function IsMultipleModelFamilyExists(tempTable As DataTable)
        Dim BaseModel As String = ""
        For Each tRow As DataRow In tempTable.Rows
            If BaseModel = "" Then
                BaseModel = tRow.Item("BaseModel")
            Else
                If tRow.Item("BaseModel") <> BaseModel Then
                    Return True
                End If

            End If
        Next

        Return False

    End Function

    Private Function NewIsMultipleModelFamilyExists(tempTable As DataTable)
        Dim BaseModel As New Collection

        For Each tRow As DataRow In tempTable.Rows
            If Not BaseModel.Contains(tRow.Item("BaseModel")) Then
                BaseModel.Add(0, tRow.Item("BaseModel"))
            Else
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Wraps the scalars into arrays and forwards to the main overload, putting the arguments in
    ''' its order. SearchBy is passed as this method's own copy, so a mode switch made by the main
    ''' overload is not seen by this caller.
    ''' </summary>
    Public Function GetSearchDataBaseModel(ByVal ComponentTypeId As Integer, ByVal manufacturer As String, ByVal modelCode As String, ByVal SearchCriteria() As String, ByVal SearchBy As String, ApplicationID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType, ByVal SeachCondition() As String, ByRef IsMultipleModelFamily As Boolean) As DataTable
        Dim manufactureres() As String
        Dim ComponentTypeIds() As Integer
        manufactureres = New String() {manufacturer}
        ComponentTypeIds = New Integer() {ComponentTypeId}
        Return GetSearchDataBaseModel(ComponentTypeIds, manufactureres, modelCode, SearchBy, ApplicationID, UnitType, SearchCriteria, SeachCondition, IsMultipleModelFamily)
    End Function

    ''' <summary>
    ''' Same forwarding as the overload above, with only the manufacturer wrapped.
    ''' </summary>
    Public Function GetSearchDataBaseModel(ByVal ComponentTypeIds() As Integer, ByVal manufacturer As String, ByVal modelCode As String, ByVal SearchCriteria() As String, ByVal SearchBy As String, ApplicationID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType, ByVal SeachCondition() As String, ByRef IsMultipleModelFamily As Boolean) As DataTable
        Dim manufactureres() As String
        manufactureres = New String() {manufacturer}
        Return GetSearchDataBaseModel(ComponentTypeIds, manufactureres, modelCode, SearchBy, ApplicationID, UnitType, SearchCriteria, SeachCondition, IsMultipleModelFamily)
    End Function

    ''' <summary>
    ''' Searches with a fallback chain and reports the mode that produced the rows back through the
    ''' ByRef SearchBy. Part number search is tried first, then model code, then model family. The
    ''' columns are then reduced to suit that mode. With the part join the columns are ModelCodeID,
    ''' ModelCode, BaseModel, Manufacturer, Description, ComponentTypeId and PartNumber; without it,
    ''' PartNumber is absent.
    ''' </summary>
    Public Function GetSearchDataBaseModel(ByVal ComponentTypeId() As Integer, ByVal manufacturers() As String, ByVal modelCode As String, ByRef SearchBy As String, ApplicationID As Integer, UnitType As HyDrawSystem.Utilities.EnumUnitType, ByVal SearchCriteria() As String, ByVal PropCondition() As String, ByRef MultipleModelFamily As Boolean) As DataTable
        Dim ComponentTypeIds As String = String.Empty
        Dim osql As String
        Dim oRetTable As DataTable
        Dim modelCodeSelectSql As String

        If SearchBy.Contains("Part") Then
            osql = "SELECT Components.ModelCodeID, ModelCode,BaseModel, Manufacturer, Description,ComponentTypeId,ComponentPartNumber.PartNumber"
            osql = osql & " FROM Components, manufacturer,ComponentPartNumber"
            osql = osql & " WHERE Manufacturer.ManufacturerID = Components.ManufacturerID  and ComponentPartNumber.ModelCodeID=Components.ModelCodeID"
        Else
            osql = "SELECT ModelCodeID, ModelCode,BaseModel, Manufacturer, Description,ComponentTypeId"
            osql = osql & " FROM Components, manufacturer"
            osql = osql & " WHERE Manufacturer.ManufacturerID = Components.ManufacturerID"
        End If

        If manufacturers.Length = 1 Then
            If manufacturers(0).Trim() <> String.Empty Then
                If UseSQLLibrary Then
                    osql = osql & " and manufacturer.Manufacturer=N'" & manufacturers(0).Replace("'", "''") & "'"
                Else
                    osql = osql & " and manufacturer.Manufacturer='" & manufacturers(0).Replace("'", "''") & "'"

                End If

            End If
        ElseIf manufacturers.Length > 1 Then
            If UseSQLLibrary Then
                osql = osql & " and manufacturer.Manufacturer IN (N'" & manufacturers(0).Replace("'", "''") & "'"
            Else
                osql = osql & " and manufacturer.Manufacturer IN ('" & manufacturers(0).Replace("'", "''") & "'"

            End If

            For i = 1 To manufacturers.Length - 1
                osql = osql & ",'" & manufacturers(i).Replace("'", "''") & "'"
            Next i
            osql = osql & ")"
        End If

        If ComponentTypeId.Length = 1 Then
            ComponentTypeIds &= " and ComponentTypeId = " & ComponentTypeId(0)
        ElseIf ComponentTypeId.Length > 1 Then
            ComponentTypeIds = " and ComponentTypeId IN (" & ComponentTypeId(0)
            For i = 1 To ComponentTypeId.Length - 1
                ComponentTypeIds &= "," & ComponentTypeId(i)
            Next
            ComponentTypeIds = ComponentTypeIds & ")"
        End If
        If ComponentTypeIds <> String.Empty Then
            osql = osql & ComponentTypeIds
        End If

        ' The filtered base query is kept separately so each fallback attempt below can append its
        ' own search condition to the same starting text.
        modelCodeSelectSql = osql
        osql = AddSearchByInQuery(modelCode, SearchBy, modelCodeSelectSql, True)

        oRetTable = FillUsingAdapterAndReturnDataTable(osql, "ComponentData")
        ' If the part number search finds nothing, it is retried as a model code search. If that
        ' is still empty, or the original mode was not part, a model family search is run with
        ' isStartsWith False. Nothing is returned if that is also empty.
        If oRetTable Is Nothing OrElse oRetTable.Rows.Count = 0 Then
            If SearchBy.Contains("Part") Then
                SearchBy = "Model Code"
                osql = AddSearchByInQuery(modelCode, SearchBy, modelCodeSelectSql, True)
                oRetTable = FillUsingAdapterAndReturnDataTable(osql, "ComponentData")
            End If
            If oRetTable Is Nothing OrElse oRetTable.Rows.Count = 0 Then
                If SearchBy.Contains("Part") Then Return oRetTable
                ''''''Model Family
                SearchBy = "Base"
                osql = AddSearchByInQuery(modelCode, SearchBy, modelCodeSelectSql, False)
                oRetTable = FillUsingAdapterAndReturnDataTable(osql, "ComponentData")
                If oRetTable Is Nothing OrElse oRetTable.Rows.Count = 0 Then
                    Return Nothing
                End If
            End If

        End If
        If SearchCriteria IsNot Nothing Then
            If SearchBy.Contains("Part") Then
                AddSearchProperties(oRetTable, SearchCriteria, UnitType, PropCondition, True, modelCode)
            Else
                AddSearchProperties(oRetTable, SearchCriteria, UnitType, PropCondition, False, "")
            End If
        End If

        ' "Model Code" matches this upper-cased test. A model code result of more than 20 rows
        ' that spans several families is switched to the family view.
        If SearchBy.ToUpperInvariant().Contains("MODEL") Then
            If oRetTable.Rows.Count > 20 Then
                If IsMultipleModelFamily(oRetTable) Then
                    SearchBy = "Base"
                End If
            End If
        End If
        ' Computed before the columns are trimmed, because the Base and Part branches below remove
        ' the BaseModel column. It is True as soon as any BaseModel value appears on a second row.
        ' Collection keys compare without regard to case.
        MultipleModelFamily = NewIsMultipleModelFamilyExists(oRetTable)

        If SearchBy.Contains("Base") Then
            ' The higher index is removed first so that index 0 still refers to ModelCodeID.
            ' ToTable(True) then keeps one row per distinct family, manufacturer, description and
            ' type.
            oRetTable.Columns.RemoveAt(1)
            oRetTable.Columns.RemoveAt(0)
            oRetTable = oRetTable.DefaultView.ToTable(True)
        ElseIf SearchBy.Contains("Part") Then
            ' This drops BaseModel and ModelCodeID, moves PartNumber to the front, and removes
            ' duplicate rows.
            oRetTable.Columns.RemoveAt(2)
            oRetTable.Columns.RemoveAt(0)
            oRetTable.Columns("PartNumber").SetOrdinal(0)
            oRetTable = oRetTable.DefaultView.ToTable(True)
        Else
            ' A subsystem search keeps BaseModel and drops only the id. Any other mode also drops
            ' BaseModel.
            If SearchBy.Contains("SubSystem") Then
                oRetTable.Columns.RemoveAt(0)
            Else
                oRetTable.Columns.RemoveAt(2)
                oRetTable.Columns.RemoveAt(0)

            End If
        End If
        Return oRetTable
    End Function

    ''' <summary>
    ''' ProcessModelCode turns the input into the LIKE pattern, with isStartsWith passed through. An
    ''' empty pattern returns the query unchanged, with no filter and no ordering. "Base" is checked
    ''' first, so it takes precedence over "Part" when SearchBy contains both.
    ''' </summary>
    Private Function AddSearchByInQuery(ByVal modelCode As String, ByVal SearchBy As String, ByVal osql As String, ByVal isStartsWith As Boolean, Optional ByVal OrderBy As Boolean = True) As String
        modelCode = ProcessModelCode(modelCode, isStartsWith)
        If modelCode <> String.Empty Then
            If SearchBy.Contains("Base") Then ''Model Fammily
                If UseSQLLibrary Then
                    ' The nested REPLACE calls strip '-', '/', '*', space, '|' and '\' from the
                    ' stored value before matching. For example, "AB-12/3" is compared as "AB123".
                    osql = osql & " and REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(BaseModel, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N'" & modelCode & "'"
                Else
                    osql = osql & " and REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(BaseModel, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE '" & modelCode & "'"
                End If
                ' The ORDER BY clause ends the statement, so no condition can be appended to the
                ' returned text after it.
                If OrderBy Then
                    osql = osql & " order by BaseModel"
                End If

            ElseIf SearchBy.Contains("Part") = False Then ' Model code
                If UseSQLLibrary Then
                    osql = osql & " and REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ModelCode, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N'" & modelCode & "'"
                Else
                    osql = osql & " and REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ModelCode, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE '" & modelCode & "'"
                End If
                If OrderBy Then
                    osql = osql & " order by ModelCode"
                End If

            ElseIf SearchBy.Contains("Part") Then
                If UseSQLLibrary Then
                    osql = osql & " and REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ComponentPartNumber.PartNumber, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N'" & modelCode & "'"
                Else
                    osql = osql & " and REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ComponentPartNumber.PartNumber, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE '" & modelCode & "'"
                End If
                If OrderBy Then
                    osql = osql & " order by ComponentPartNumber.PartNumber"
                End If

            End If
        End If

        Return osql
    End Function
End Class
