' Wraps one OLE DB connection to a geometry catalogue and offers queries and edits over five
' tables: FolderPath roots, SubFolders under them, Category, CADFiles that point at a category and
' a subfolder, and ComponentCADFile rows linking component IDs to files. The storage is either a
' local GeometryData.mdb file or a SQL Server catalog, chosen when the object is constructed.
' Methods that take names first turn them into IDs through scalar lookups that return 0 when
' nothing matches, and then build the statement with that ID. Reads go through
' FillUsingAdapterAndReturnDataTable or the ExecuteScalar helpers, and writes go through
' TransactedCommandExicuteNonQuery, which gives each statement its own transaction. The
' constructor must open oConn before any other method runs, and CloseConnection or Dispose ends
' its use because oConn is set to Nothing.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Runtime.InteropServices
Public Class GeometryData
    Implements IDisposable
    ''' <summary>
    ''' Every query and command in the class uses this one connection. A failed open in the
    ''' constructor leaves it closed, and later calls still use it.
    ''' </summary>
    Public oConn As OleDbConnection
    ''' <summary>
    ''' Set by Dispose(Boolean), so a repeated Dispose does not call CloseConnection again.
    ''' </summary>
    Private disposedValue As Boolean = False
    ''' <summary>
    ''' Supplies the localized message texts, looked up by key, that are shown when the connection
    ''' cannot be opened.
    ''' </summary>
    Private oResManager As VestLocalization.ResManager = New VestLocalization.ResManager

    ''' <summary>
    ''' Shared by all instances, it holds the last SQL catalog name whose absence was passed over
    ''' silently. With showMsg 0, only the first failure for a given missing catalog is silent; a
    ''' later attempt with the same name falls through to the error message.
    ''' </summary>
    Private Shared PrevLibName As String = String.Empty
    ''' <summary>
    ''' Reads the storage settings, builds the matching connection string and opens it. Failures are
    ''' reported by message box instead of being thrown, so the caller always gets an instance, even
    ''' when the connection is closed. showMsg matters only on the SQL path when the open fails: 0
    ''' stays silent for a newly named missing catalog, 1 stays silent whenever the catalog is
    ''' missing, and any other value always goes on to the message.
    ''' </summary>
    Public Sub New(Optional ByVal DataFolder As String = "", Optional ByVal HydrawUtility As Object = Nothing, Optional ByVal showMsg As Short = 0)
        Dim ConnectionString As String, User As String, Pass As String
        Dim Database As String = "GeometryData"
        Try
            ' Without a utility object the settings come from GetUtility and outility. A supplied
            ' object is read late-bound, so a member it lacks raises an exception that lands in
            ' the Catch below.
            If (HydrawUtility Is Nothing) Then
                GetUtility()
                Database = outility.SQLGeometryData
            Else
                UseSQLLibrary = HydrawUtility.UseSQLLibrary
                SQLServerName = HydrawUtility.SQLServerName
                SQLUserName = HydrawUtility.SQLUserName
                SQLPassword = HydrawUtility.SQLPassword
                Database = HydrawUtility.SQLGeometryData
            End If
        Catch
            ' Any failure while reading settings falls back to the local file with blank server
            ' credentials, whatever had been assigned before the exception.
            UseSQLLibrary = False
            SQLServerName = String.Empty
            SQLUserName = String.Empty
            SQLPassword = String.Empty
        End Try
        If UseSQLLibrary = False Then
            ' A blank or whitespace-only DataFolder falls back to DataFodlerPath. The database
            ' file name is always GeometryData.mdb.
            If DataFolder.Trim() = String.Empty Then
                DataFolder = DataFodlerPath
            End If

            Dim DBPath As String
            DBPath = DataFolder & "\" & "GeometryData.mdb"
            ConnectionString = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4; Data Source=" & DBPath

        Else
            ' SetEncryptor runs before DecryptText, so the stored user name and password are
            ' decoded before they go into the connection string. Database becomes the Initial
            ' Catalog.
            SetEncryptor()
            User = DecryptText(SQLUserName)
            Pass = DecryptText(SQLPassword)
            ConnectionString = "Provider=SQLOLEDB;Data Source=" & SQLServerName & ";Initial Catalog=" & Database & ";User id=" & User & ";Password=" & Pass & ";"
        End If

        oConn = New OleDbConnection(ConnectionString)
        Try
            oConn.Open()

        Catch ex As InvalidOperationException
            ' An InvalidOperationException from Open gets the text saying the database engine is
            ' not installed, worded for 64-bit or 32-bit according to is64BitProcess.
            ' ConnErrorMsgShown is set here and not cleared anywhere in this class, so once it is
            ' True, later failures show nothing.
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                If is64BitProcess = True Then
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & oResManager.GetString("MicrosoftAccessDatabaseEngine201064BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & oResManager.GetString("MicrosoftAccessDatabaseEngine201032BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
        Catch ex As SEHException
            ' For an SEHException in a 64-bit process, the wording depends on Is32BitAccess. A
            ' 32-bit process shows the exception's own message instead.
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                If is64BitProcess = True Then
                    Dim DriverVersion As String
                    If Is32BitAccess() = True Then
                        DriverVersion = oResManager.GetString("YouAreUsing32BitMicrosoftAccessDriverIn64BitOperatingSystemPleaseReconfigure64BitMicrosoftAccessDriverAndTryAgain")
                    Else
                        DriverVersion = oResManager.GetString("PleaseMakeSure32BitMicrosoftOfficeIsNotInstalledAsThisWillCauseConfigurationInconsistenciesWithThe64BitMicrosoftAccessDriverUsedInTheProgram")
                    End If
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & Environment.NewLine & DriverVersion, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
        Catch ex As Exception
            ' On the SQL path, a missing catalog can end the constructor quietly before the
            ' message check. VB's And does not short-circuit, so CheckDBExistence runs even when
            ' PrevLibName already equals Database. It receives the decrypted User and Pass, which
            ' are assigned only on this path.
            If UseSQLLibrary = True Then
                If showMsg = 0 Then
                    If PrevLibName.Equals(Database) = False And CheckDBExistence(Database, User, Pass) = False Then
                        PrevLibName = Database
                        Exit Sub
                    End If
                ElseIf showMsg = 1 And CheckDBExistence(Database, User, Pass) = False Then
                    PrevLibName = Database
                    Exit Sub
                End If
            End If

            ' This is reached for the local file, for showMsg values other than 0 and 1, and
            ' whenever the catalog exists or its name is already remembered in PrevLibName.
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
            End If
        End Try
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Only the first call with disposing True closes oConn. disposedValue is set even when
    ''' disposing is False, so a later Dispose() would then skip closing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposedValue = False Then
            If disposing = True Then
                Call CloseConnection()
            End If
        End If
        disposedValue = True
    End Sub
    ''' <summary>
    ''' Errors from Close are swallowed, and oConn becomes Nothing either way, so a second call only
    ''' hits a NullReferenceException that is swallowed too. After this, commands are built with no
    ''' connection, and the scalar helpers return 0, False or an empty string.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            Try
                oConn.Close()
            Catch ex As Exception
            End Try
        Finally
            oConn = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Lists files with their category, subfolder and root path. An unknown or empty Category
    ''' resolves to ID 0, which skips the category filter and returns every category. FileName is a
    ''' prefix match with quotes doubled, e.g. O'Ring becomes LIKE 'O''Ring%'. An empty name adds no
    ''' filter.
    ''' </summary>
    Public Function GetGeometry(ByVal Category As String, ByVal FileName As String) As DataTable
        Dim CategoryID As Integer
        Dim sqlselectCommand As String
        Dim FolderPath As String = String.Empty
        CategoryID = GetCategoryID(Category)
        sqlselectCommand = "Select FileName,CategoryName,FolderName, FolderPath from CADFiles ,SubFolders,Category,FolderPath Where CADFiles.subFolderID=SubFolders.SubfolderID and CADFiles.CategoryID=Category.CategoryID  and Subfolders.FolderID=FolderPath.ID"
        If CategoryID > 0 Then
            sqlselectCommand = sqlselectCommand & " And CADFiles.CategoryID= " & CategoryID
        End If
        If FileName <> "" Then
            sqlselectCommand = sqlselectCommand & " And CADFiles.FileName like '" & Replace(FileName, "'", "''") & "%'"
        End If

        Return FillUsingAdapterAndReturnDataTable(sqlselectCommand, "GeometryData")
    End Function
    ''' <summary>
    ''' Uses inner joins over five tables, so a link is returned only when its file still has a
    ''' matching category, subfolder and root row. Rows come back in the order of
    ''' ComponentCADFile.ID.
    ''' </summary>
    Public Function GetLinkDataByModelCodeID(ByVal modelCodeID As Integer) As DataTable
        Dim sqlSelectCommand As String = "Select CADFiles.ID,FileName,CategoryName,FolderName, FolderPath,isWebFolder"
        sqlSelectCommand = sqlSelectCommand + " From CADFiles, Category, ComponentCADFile, SubFolders, FolderPath "
        sqlSelectCommand = sqlSelectCommand + " Where Category.CategoryID = CADFiles.CategoryID And CADFiles.ID = ComponentCADFile.FileID "
        sqlSelectCommand = sqlSelectCommand + " and CADFiles.SubFolderID = SubFolders.SubFolderID and SubFolders.FolderId = FolderPath.ID"
        sqlSelectCommand = sqlSelectCommand + " and ComponentCADFile.CompId = " & modelCodeID
        sqlSelectCommand = sqlSelectCommand + " Order By ComponentCADFile.ID"
        Return FillUsingAdapterAndReturnDataTable(sqlSelectCommand, "LinkedData")
    End Function
    Public Function GetFileDataByID(ByVal ID As Integer) As DataTable
        Dim sqlselectCommand As String = "Select * from CADFiles Where ID=" & ID
        Return FillUsingAdapterAndReturnDataTable(sqlselectCommand, "CADFile")
    End Function
    Public Function GetLinkedModelCodeByGeoID(ByVal geometryID As Integer) As DataTable
        Dim sqlselectCommand As String = "Select CompID From ComponentCADFile Where FileID=" & geometryID
        Return FillUsingAdapterAndReturnDataTable(sqlselectCommand, "FolderPath")
    End Function
    Public Function GetFoldersPath() As DataTable
        Dim sqlselectCommand As String = "Select * From FolderPath"
        Return FillUsingAdapterAndReturnDataTable(sqlselectCommand, "FolderPath")
    End Function
    Public Function GetSubFoldersPath() As DataTable
        Dim sqlselectCommand As String = "Select * From SubFolders"
        Return FillUsingAdapterAndReturnDataTable(sqlselectCommand, "SubFolders")
    End Function
    ''' <summary>
    ''' Returns only the FolderName column; ChangeRootFolder relies on this when it reads column 0
    ''' as the subfolder name.
    ''' </summary>
    Public Function GetSubFoldersPath(ByVal FolderID As Integer) As DataTable
        Dim sqlselectCommand As String = "Select FolderName From SubFolders where FolderID =" & FolderID
        Return FillUsingAdapterAndReturnDataTable(sqlselectCommand, "SubFolders")
    End Function
    Public Function GetCategories() As DataTable
        ' DISTINCT folds repeated names, so a category name stored twice appears once.
        Dim sqlselectCommand As String = "SELECT distinct CategoryName from Category order by CategoryName"
        Return FillUsingAdapterAndReturnDataTable(sqlselectCommand, "Category")
    End Function
    ''' <summary>
    ''' Only an OleDbException is turned into Nothing, so callers such as CleanRootFolders test for
    ''' Nothing before reading rows. Any other exception type reaches the caller.
    ''' </summary>
    Private Function FillUsingAdapterAndReturnDataTable(ByVal sqlselectCommand As String, ByVal TableName As String) As DataTable
        Dim DT As New DataTable(TableName)
        Try
            Using adapter As New OleDbDataAdapter(sqlselectCommand, oConn)
                adapter.Fill(DT)
            End Using
            Return DT
        Catch ex As OleDbException
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' CategoryName is ByRef but never assigned, so the caller's variable is unchanged. Every row
    ''' with that name is deleted, whether or not files still refer to its ID.
    ''' </summary>
    Public Function DeleteCategory(ByRef CategoryName As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Delete From Category Where CategoryName=?"
        Return TransactedCommandExicuteNonQuery(sqlCommandText, CategoryName)
    End Function
    ''' <summary>
    ''' The new name goes through the only placeholder, while the integer ID is concatenated. An
    ''' unknown ID updates no rows and still returns True.
    ''' </summary>
    Public Function UpdateCategory(ByVal CategoryID As Integer, ByVal CategoryName As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Update Category Set CategoryName=?"
        sqlCommandText = sqlCommandText & " Where CategoryID=" & CategoryID
        Return TransactedCommandExicuteNonQuery(sqlCommandText, CategoryName)
    End Function
    ''' <summary>
    ''' isCategoryExists is not called first, so a repeated name is left for the database to accept
    ''' or reject.
    ''' </summary>
    Public Function InsertCategory(ByVal CategoryName As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Insert Into Category(CategoryName) Values(?)"
        Return TransactedCommandExicuteNonQuery(sqlCommandText, CategoryName)
    End Function

    ''' <summary>
    ''' Creates the root folder first when it is missing, using isWebFolder from this call; an
    ''' existing root keeps its stored flag. Each insert commits on its own, so the new root stays
    ''' even if the subfolder insert fails.
    ''' </summary>
    Public Function InsertSubFolder(ByVal FolderPath As String, ByVal SubFolderPath As String, ByVal isWebFolder As Boolean) As Boolean
        Dim sqlCommandText As String
        Dim FolderID As Integer
        If isFolderExists(FolderPath) = False Then
            InsertFolder(FolderPath, isWebFolder)
        End If
        FolderID = GetFolderPathID(FolderPath)
        sqlCommandText = "Insert Into SubFolders(FolderName, FolderID) Values(?," & FolderID & ")"
        Return TransactedCommandExicuteNonQuery(sqlCommandText, SubFolderPath)
    End Function
    Public Function InsertFolder(ByVal FolderPath As String, ByVal isWebfolder As Boolean) As Boolean
        Dim sqlCommandText As String
        ' GetBooleanValue supplies the flag as literal SQL text, while the path travels through
        ' the placeholder.
        sqlCommandText = "Insert Into FolderPath(FolderPath,isWebfolder) Values(?," & GetBooleanValue(isWebfolder) & ")"
        Return TransactedCommandExicuteNonQuery(sqlCommandText, FolderPath)
    End Function
    ''' <summary>
    ''' Returns False when newFolderPath is already a root, so this method never gives two roots the
    ''' same path. The placeholders are positional: newFolderPath fills the SET and oldFolderPath
    ''' the WHERE, in argument order.
    ''' </summary>
    Public Function UpdateFolderPath(ByVal oldFolderPath As String, ByVal newFolderPath As String) As Boolean
        Dim sqlCommandText As String
        If isFolderExists(newFolderPath) = True Then
            Return False
        End If
        sqlCommandText = "Update FolderPath set Folderpath=? Where folderpath=?"
        Return TransactedCommandExicuteNonQuery(sqlCommandText, newFolderPath, oldFolderPath)
    End Function
    ''' <summary>
    ''' FileName is ByRef but only read. An unknown name resolves to ID 0, and the delete still
    ''' returns True because matching no rows raises no error.
    ''' </summary>
    Public Function DeleteLinkData(ByRef FileName As String) As Boolean
        Dim ID As Integer
        Dim sqlCommandText As String
        ID = GetGeometryId(FileName)
        sqlCommandText = "Delete from ComponentCADFile Where FileID =" & ID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function

    ''' <summary>
    ''' Subfolders are cleared first, so a root left empty by that pass already counts as unused
    ''' when the roots are checked. For example, a root whose only subfolder holds no files is
    ''' removed in a single call. Each delete commits separately, and failures are ignored.
    ''' </summary>
    Public Sub CleanRootFolders()
        Dim SubFolderTable As DataTable = GetSubFoldersPath()
        Dim FoldersTable As DataTable

        If SubFolderTable IsNot Nothing Then
            For i As Integer = 0 To SubFolderTable.Rows.Count - 1
                Dim SubFolderID As Integer = SubFolderTable.Rows(i)("SubFolderID")
                If isSubFolderUsed(SubFolderID) = False Then
                    DeleteSubFolder(SubFolderID)
                End If
            Next
        End If

        FoldersTable = GetFoldersPath()
        If FoldersTable IsNot Nothing Then
            For i As Integer = 0 To FoldersTable.Rows.Count - 1
                Dim FolderID As Integer = FoldersTable.Rows(i)("ID")
                If isRootFolderUsed(FolderID) = False Then
                    DeleteFolder(FolderID)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Removes one file-to-component pair and leaves other components linked to the same file.
    ''' </summary>
    Public Function DeleteModelCodeLink(ByRef FileName As String, ByVal ModelCodeId As Integer) As Boolean
        Dim ID As Integer
        Dim sqlCommandText As String
        ID = GetGeometryId(FileName)
        sqlCommandText = "Delete from ComponentCADFile Where FileID =" & ID & " and CompID = " & ModelCodeId
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Deletes the file row only. ComponentCADFile rows pointing at its ID are not touched here,
    ''' and its subfolder stays until CleanRootFolders runs.
    ''' </summary>
    Public Function DeleteGeometry(ByVal FileName As String) As Boolean
        Dim ID As Integer
        Dim sqlCommandText As String
        ID = GetGeometryId(FileName)
        sqlCommandText = "Delete From CADFiles Where ID=" & ID

        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Makes sure the root and subfolder exist, then inserts the file. An unknown category is
    ''' written as 0, and CategoryID and SubFolderID are held as strings only to be concatenated.
    ''' Only the final insert's result is returned; folder rows created before it stay even when it
    ''' fails.
    ''' </summary>
    Public Function InsertGeometry(ByVal FileName As String, ByVal Category As String, ByVal FolderPath As String, ByVal SubfolderPath As String, ByVal isWebFolder As Boolean) As Boolean
        Dim sqlCommandText As String
        Dim CategoryID, SubFolderID As String
        CategoryID = GetCategoryID(Category)
        If isSubFolderExists(FolderPath, SubfolderPath) = False Then
            InsertSubFolder(FolderPath, SubfolderPath, isWebFolder)
        End If
        SubFolderID = GetSubFolderPathID(FolderPath, SubfolderPath)
        sqlCommandText = "Insert Into CADFiles (FileName,CategoryID,subFolderID) Values(?," & CategoryID & "," & SubFolderID & ");"
        Return TransactedCommandExicuteNonQuery(sqlCommandText, FileName)

    End Function
    ''' <summary>
    ''' ID is ByRef but only read. FileName fills the single placeholder.
    ''' </summary>
    Public Function UpdateGeometryByID(ByRef ID As Integer, ByVal FileName As String, ByVal CategoryID As Integer, ByVal SubFolderID As Integer) As Boolean
        Dim sqlCommandText As String

        sqlCommandText = "Update CADFiles set filename=?,CategoryID=" & CategoryID & ",subFolderID=" & SubFolderID & " Where ID=" & ID
        Return TransactedCommandExicuteNonQuery(sqlCommandText, FileName)
    End Function
    ''' <summary>
    ''' SubfolderPath comes before FolderPath here, the reverse of InsertGeometry. The old name is
    ''' resolved before anything changes, so an unknown OldFileName targets ID 0.
    ''' </summary>
    Public Function UpdateGeometry(ByVal OldFileName As String, ByVal FileName As String, ByVal Category As String, ByVal SubfolderPath As String, ByVal FolderPath As String, ByVal isWebFolder As Boolean) As Boolean
        Dim sqlCommandText As String
        Dim CategoryID, GeometryId As Integer
        Dim SubFolderID As String
        GeometryId = GetGeometryId(OldFileName)
        CategoryID = GetCategoryID(Category)
        If isSubFolderExists(FolderPath, SubfolderPath) = False Then
            InsertSubFolder(FolderPath, SubfolderPath, isWebFolder)
        End If
        SubFolderID = GetSubFolderPathID(FolderPath, SubfolderPath)
        sqlCommandText = "Update CADFiles set filename=?,CategoryID=" & CategoryID & ",subFolderID=" & SubFolderID & " Where ID=" & GeometryId
        Return TransactedCommandExicuteNonQuery(sqlCommandText, FileName)

    End Function
    Public Function UpdateGeometryByFileName(ByVal FileName As String, ByVal CategoryID As Integer, ByVal SubFolderID As Integer, ByVal oldFileName As String) As Boolean
        Dim sqlCommandText As String
        ' The three placeholders take FileName, CategoryID and oldFileName in that order, and
        ' SubFolderID is concatenated. Every row carrying oldFileName is updated.
        sqlCommandText = "Update CADFiles set FileName=?,CategoryID=?,subFolderID=" & SubFolderID & " Where FileName=?"
        Return TransactedCommandExicuteNonQuery(sqlCommandText, FileName, CategoryID, oldFileName)
    End Function
    ''' <summary>
    ''' If the pair already exists, nothing is changed and True is returned.
    ''' </summary>
    Public Function InsertLinkData(ByVal FileName As String, ByVal compID As Integer) As Boolean
        Dim ID As Integer
        Dim sqlCommandText As String
        ID = GetGeometryId(FileName)
        ' The existence check and the insert are separate commands, each with its own transaction.
        If isComponentLinkedToCADFile(compID, ID) = False Then
            sqlCommandText = "Insert into ComponentCADFile (FileID,CompID) Values(" & ID & "," & compID & ")"
            Return TransactedCommandExicuteNonQuery(sqlCommandText)
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' CInt on the text rounds halves to even, e.g. "12.5" gives 12. Non-numeric text throws out of
    ''' the method instead of returning Nothing.
    ''' </summary>
    Public Function GetCADFileIDFromModelID(ByVal ModelCodeID As String) As DataTable
        Dim sqlCommandText As String
        Dim CompID As Integer
        CompID = CInt(ModelCodeID)
        sqlCommandText = "select * from ComponentCADFile where CompID=" & CompID
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "CADComponent")
    End Function
    ''' <summary>
    ''' Returns the Boolean result boxed as Object. ModelCodeID is converted the same way as in
    ''' GetCADFileIDFromModelID.
    ''' </summary>
    Public Function DeleteCADFileIDFromModelID(ByVal ModelCodeID As String) As Object
        Dim sqlCommandText As String
        Dim CompID As Integer
        CompID = CInt(ModelCodeID)
        sqlCommandText = "Delete from ComponentCADFile where CompID=" & CompID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)

    End Function
    ''' <summary>
    ''' Points every link row of the component at the file, so a component with several links ends
    ''' up with all of them naming the same file.
    ''' </summary>
    Public Function UpdateLinkData(ByVal FileName As String, ByVal compID As Integer) As Boolean
        Dim ID As Integer
        Dim sqlCommandText As String
        ID = GetGeometryId(FileName)
        sqlCommandText = "Update ComponentCADFile set FileId =" & ID & " Where CompID=" & compID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String) As Boolean
        Return TransactedCommandExicuteNonQuery(sqlCommandText, New Object() {})
    End Function
    ''' <summary>
    ''' OLE DB placeholders are positional, so values must follow the order of the ? marks; the name
    ''' given to each parameter plays no part. A Nothing value is sent as DBNull.Value.
    ''' </summary>
    Private Function CreateCommand(ByVal sqlCommandText As String, ByVal values() As Object) As OleDbCommand
        Dim Command As New OleDbCommand(sqlCommandText, oConn)
        For Each value As Object In values
            Command.Parameters.AddWithValue("?", If(value, DBNull.Value))
        Next
        Return Command
    End Function
    ''' <summary>
    ''' Each call is its own transaction and is committed on success. Only an OleDbException is
    ''' rolled back and reported as False; any other exception goes to the caller. The transaction
    ''' is disposed in Finally whatever the outcome.
    ''' </summary>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal ParamArray values() As Object) As Boolean

        Dim Command As OleDbCommand
        Dim myTrans As OleDbTransaction = Nothing
        Try
            myTrans = oConn.BeginTransaction
            Command = CreateCommand(sqlCommandText, values)
            Command.Transaction = myTrans
            Command.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As OleDbException
            myTrans.Rollback()
            Return False
        Finally
            If myTrans IsNot Nothing Then myTrans.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Moves every file of one subfolder to another by ID. ChangeRootFolder uses it when merging
    ''' subfolders that share a name.
    ''' </summary>
    Public Function UpdateGeometry(ByVal oldFSubolderID As Integer, ByVal newSubFolderID As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Update CADFiles set SubFolderID=" & newSubFolderID & " Where SubFolderID=" & oldFSubolderID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Takes the root's ID rather than its path, so no path lookup is needed. A count of 0,
    ''' including one from a failed query, gives False.
    ''' </summary>
    Private Function isSubFolderExistsByID(ByVal SUbfolderPath As String, ByVal RootFolderID As Integer) As Boolean
        Dim sqlCommandText As String
        Dim Count As Integer
        sqlCommandText = "Select Count(*) From SubFolders Where FolderName = ? and FolderID = " & RootFolderID
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, SUbfolderPath)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Moves each subfolder of the old root under the new root. When the new root already has a
    ''' subfolder with the same name, the files are pointed there and the old subfolder row is
    ''' deleted; otherwise the row's FolderID is changed. The old root row is kept, and True is
    ''' returned whatever the single steps reported.
    ''' </summary>
    Public Function ChangeRootFolder(ByVal oldFolderPath As String, ByVal newFolderPath As String) As Boolean
        Dim oldFolderID As Integer
        Dim newFolderID As Integer
        Dim SubFoldersTable As DataTable
        Dim OldSubFolderID As Integer
        Dim sqlCommandText As String
        Dim SubFolderName As String
        oldFolderID = GetFolderPathID(oldFolderPath)
        newFolderID = GetFolderPathID(newFolderPath)
        SubFoldersTable = GetSubFoldersPath(oldFolderID)
        For i As Integer = 0 To SubFoldersTable.Rows.Count - 1
            SubFolderName = SubFoldersTable.Rows(i).Item(0).ToString
            If isSubFolderExistsByID(SubFolderName, newFolderID) = True Then
                Dim NewSubFolderID As Integer
                NewSubFolderID = GetSubFolderPathID(newFolderPath, SubFolderName)
                OldSubFolderID = GetSubFolderPathID(oldFolderPath, SubFolderName)
                UpdateGeometry(OldSubFolderID, NewSubFolderID)
                DeleteSubFolder(OldSubFolderID)
            Else
                ' This statement moves only the current subfolder to the new root.
                sqlCommandText = "Update SubFolders set FolderID=" & newFolderID & " Where FolderID=" & oldFolderID & " and FolderName=?"
                TransactedCommandExicuteNonQuery(sqlCommandText, SubFolderName)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns 0 when no row matches or the query fails. With duplicate names, ExecuteScalar yields
    ''' the ID from the first returned row.
    ''' </summary>
    Public Function GetGeometryId(ByVal fileName As String) As Integer
        Dim sqlCommandText As String
        Dim ID As Integer
        sqlCommandText = "Select ID FROM CADFiles WHERE FileName =?"
        ID = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, fileName)
        Return ID
    End Function
    Public Function GetFolderPathID(ByVal folderpath As String) As Integer
        Dim sqlCommandText As String
        Dim ID As Integer
        sqlCommandText = "Select ID From FolderPath Where FolderPath=?"
        ID = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, folderpath)
        Return ID
    End Function
    ''' <summary>
    ''' Resolves the root first. An unknown root gives FolderID 0, so the result is 0 unless some
    ''' subfolder has FolderID 0.
    ''' </summary>
    Public Function GetSubFolderPathID(ByVal folderpath As String, ByVal subFolderPath As String) As Integer
        Dim sqlCommandText As String
        Dim folderID, ID As Integer
        folderID = GetFolderPathID(folderpath)
        sqlCommandText = "Select SubFolderID From SubFolders Where FolderName=? and FolderID=" & folderID
        ID = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, subFolderPath)
        Return ID
    End Function
    Public Function GetCategoryID(ByVal Category As String) As Integer
        Dim sqlCommandText As String
        Dim ID As Integer
        sqlCommandText = "Select CategoryID From Category Where CategoryName=?"
        ID = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, Category)
        Return ID
    End Function
    Public Function isCategoryExists(ByVal Category As String) As Boolean
        Dim Count As Integer
        Dim sqlCommandText As String
        sqlCommandText = "Select Count(*) From Category Where CategoryName = ?"
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, Category)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function isValidWebpath(ByVal path As String, Optional ByRef DocUrl As Uri = Nothing) As Boolean
        ' A fixed culture keeps the upper-casing of scheme names independent of the thread's
        ' current culture.
        Dim desCulture As New CultureInfo("en-US")
        If path.Contains("://") = False Then
            If path.Contains(":/") Then
                path = path.Replace(":/", "://")
            ElseIf path.Contains(":") Then
                Dim scheme As String = path.Substring(0, path.IndexOf(":"c)).ToUpper(desCulture)
                If scheme = "HTTP" Or scheme = "HTTPS" Then
                    path = path.Insert(path.IndexOf(":"c) + 1, "//")
                End If
            End If
        End If
        If path.Contains("://") Then
            Dim ss() As String
            ss = path.Split(":"c)
            If ss(0).ToUpper(desCulture) <> "http".ToUpper(desCulture) And ss(0).ToUpper(desCulture) <> "https".ToUpper(desCulture) Then
                path = "http" & path.Substring(ss(0).Length)
            End If
        Else
            path = "http://" & path
        End If
        path = path.Replace("\", "/")
        Try
            DocUrl = New Uri(path)
        Catch ex As Exception
            Return False
        End Try
        desCulture = Nothing
        Return True
    End Function
    ''' <summary>
    ''' A missing folder, a NULL flag and a failed query all read as False.
    ''' </summary>
    Public Function isWebFolder(ByVal folderPath As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Select isWebFolder From FolderPath Where FolderPath = ?"
        Return GetBooleanValueUsingCommandExecuteScalar(sqlCommandText, folderPath)
    End Function
    ''' <summary>
    ''' A root counts as used while any subfolder row refers to it, whether or not those subfolders
    ''' hold files.
    ''' </summary>
    Public Function isRootFolderUsed(ByVal FolderID As Integer) As Boolean
        Dim Count As Integer
        Dim sqlCommandText As String
        sqlCommandText = "Select Count(*) From SubFolders Where FolderID = " & FolderID
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' A subfolder counts as used while any file row refers to it. Links in ComponentCADFile are
    ''' not considered.
    ''' </summary>
    Public Function isSubFolderUsed(ByVal SubFolderID As Integer) As Boolean
        Dim Count As Integer
        Dim sqlCommandText As String
        sqlCommandText = "Select Count(*) From CADFiles Where SubFolderID = " & SubFolderID
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' PathID is ByRef but only read. FolderPath is written only on success, so the caller's value
    ''' survives a miss. A stored NULL or empty path also counts as a miss, because DBNull converts
    ''' to an empty string.
    ''' </summary>
    Public Function GetFolderPathByFolderID(ByRef PathID As Integer, ByRef FolderPath As String) As Boolean
        Dim sqlCommandText As String
        Dim Success As Boolean
        sqlCommandText = "Select FolderPath From FolderPath Where ID=" & PathID
        Dim FoundPath As String = GetStringValueUsingCommandExecuteScalar(sqlCommandText)
        Success = (FoundPath <> String.Empty)
        If Success Then
            FolderPath = FoundPath
        End If
        Return Success

    End Function
    Public Function DeleteFolder(ByVal ID As Integer) As Boolean
        Dim sqlCommandText As String
        Dim Success As Boolean
        sqlCommandText = "Delete from FolderPath Where ID=" & ID

        Success = TransactedCommandExicuteNonQuery(sqlCommandText)


        Return Success
    End Function
    Public Function DeleteSubFolder(ByVal ID As Integer) As Boolean
        Dim sqlCommandText As String
        Dim Success As Boolean
        sqlCommandText = "Delete from SubFolders Where SubfolderID=" & ID

        Success = TransactedCommandExicuteNonQuery(sqlCommandText)


        Return Success
    End Function
    ''' <summary>
    ''' Resolves the path first, so an unknown path targets ID 0. Subfolders under the root are not
    ''' removed here.
    ''' </summary>
    Public Function DeleteFolder(ByVal Folder As String) As Boolean
        Dim sqlCommandText As String
        Dim ID As Integer
        ID = GetFolderPathID(Folder)
        sqlCommandText = "Delete from FolderPath Where ID=" & ID


        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function

    ''' <summary>
    ''' Quotes in the file name are doubled before it goes into the literal, e.g. O'Ring becomes
    ''' 'O''Ring'. Returns the root of the first matching file, or an empty string when the file is
    ''' unknown or the query fails.
    ''' </summary>
    Public Function GetRootPath(ByVal FileName As String) As String
        Dim RootPath As String
        Dim sqlCommandText As String
        sqlCommandText = "SELECT dm.FolderPath from CADFiles c,FolderPath dm,SubFolders ds where c.SubfolderID=ds.SubFolderID and ds.FolderID=dm.ID"
        sqlCommandText = sqlCommandText & " and c.FileName='" & Replace(FileName, "'", "''") & "'"
        RootPath = GetStringValueUsingCommandExecuteScalar(sqlCommandText)
        Return RootPath
    End Function
    ''' <summary>
    ''' An unknown category resolves to 0, so the count is then of files whose CategoryID is 0.
    ''' </summary>
    Public Function isCategoryInUse(ByVal Category As String) As Boolean
        Dim CategoryID As Integer
        Dim Count As Integer
        Dim sqlCommandText As String
        CategoryID = GetCategoryID(Category)
        sqlCommandText = "select count(*) from CADFiles where CategoryID =" & CategoryID
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Counts link rows that point at the file. True means at least one component uses it.
    ''' </summary>
    Public Function isGeometryAttached(ByVal FileName As String) As Boolean
        Dim ID As Integer
        Dim sqlCommandText As String
        Dim Count As Integer
        ID = GetGeometryId(FileName)
        sqlCommandText = "Select count(*) From ComponentCADFile Where FileID=" & ID
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' A missing file and a file whose ID is 0 both read as False, since 0 is the lookup's
    ''' not-found value.
    ''' </summary>
    Public Function isGeometryExists(ByVal FileName As String) As Boolean
        Dim sqlCommandText As String
        Dim ID As Integer
        sqlCommandText = "Select ID From CADFiles Where FileName = ?"
        ID = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, FileName)
        If ID = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function isFolderExists(ByVal folderPath As String) As Boolean
        Dim Count As Integer
        Dim sqlCommandText As String
        sqlCommandText = "Select Count(*) From FolderPath Where FolderPath = ?"
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, folderPath)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Checks the root first, so an unknown root returns False instead of searching under FolderID
    ''' 0.
    ''' </summary>
    Private Function isSubFolderExists(ByVal folderPath As String, ByVal SubfolderPath As String) As Boolean
        Dim Count, FolderPathID As Integer
        Dim sqlCommandText As String
        If isFolderExists(folderPath) = False Then
            Return False
        End If
        FolderPathID = GetFolderPathID(folderPath)
        sqlCommandText = "Select Count(*) From SubFolders Where FolderName = ? and FolderID = " & FolderPathID
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, SubfolderPath)
        If Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function isComponentLinkedToCADFile(ByVal compID As Integer, ByVal FileID As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Select Count(*) From ComponentCADFile Where CompID=" & compID & " AND FileID = " & FileID
        Dim Count As Integer
        Count = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If (Count = 0) Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function GetIntegerValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Integer
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText, New Object() {})
    End Function
    ''' <summary>
    ''' Convert.ToInt32 turns Nothing (no row or a failed query) into 0. A DBNull result throws and
    ''' is caught, also giving 0. This is why 0 means not found for every ID lookup in the class.
    ''' </summary>
    Private Function GetIntegerValueUsingCommandExecuteScalar(ByVal sqlCommandText As String, ByVal ParamArray values() As Object) As Integer
        Dim obj As Object = Nothing
        Dim ID As Integer
        obj = GetValueUsingCommandExecuteScalar(sqlCommandText, values)
        Try
            ID = Convert.ToInt32(obj)
            Return ID
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Without ORDER BY, a component linked to several files yields the FileID of the first
    ''' returned row. No link gives ID 0, and then an empty string unless some file has ID 0.
    ''' </summary>
    Public Function GetLinkedFileName(ByVal CompID As Integer) As String
        Dim sqlCommandText As String
        Dim ID As Integer
        sqlCommandText = "Select FileID From ComponentCADFile Where CompID=" & CompID
        ID = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        Return GetFileNameByID(ID)
    End Function
    Public Function GetFileNameByID(ByVal ID As Integer) As String
        Dim sqlCommandText As String
        Dim FileName As String
        sqlCommandText = "Select FileName from CADFiles Where ID=" & ID
        FileName = GetStringValueUsingCommandExecuteScalar(sqlCommandText)
        Return FileName
    End Function
    ''' <summary>
    ''' No row or a failed query gives Nothing and so String.Empty. A DBNull value also becomes
    ''' String.Empty through ToString.
    ''' </summary>
    Private Function GetStringValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As String
        Dim obj As Object = Nothing
        Dim Retval As String
        obj = GetValueUsingCommandExecuteScalar(sqlCommandText)
        If obj Is Nothing Then
            Return String.Empty
        End If
        Retval = obj.ToString()
        Return Retval
    End Function
    Private Function GetBooleanValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Boolean
        Return GetBooleanValueUsingCommandExecuteScalar(sqlCommandText, New Object() {})
    End Function
    ''' <summary>
    ''' Nothing converts to False, and a DBNull result throws and is caught as False. A nonzero
    ''' numeric value converts to True.
    ''' </summary>
    Private Function GetBooleanValueUsingCommandExecuteScalar(ByVal sqlCommandText As String, ByVal ParamArray values() As Object) As Boolean
        Dim obj As Object = Nothing
        Dim Val As Boolean
        obj = GetValueUsingCommandExecuteScalar(sqlCommandText, values)
        Try
            Val = Convert.ToBoolean(obj)
            Return Val
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function GetValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Object
        Return GetValueUsingCommandExecuteScalar(sqlCommandText, New Object() {})
    End Function
    ''' <summary>
    ''' Every exception becomes Nothing, so callers cannot tell a failed query from an empty result.
    ''' </summary>
    Private Function GetValueUsingCommandExecuteScalar(ByVal sqlCommandText As String, ByVal ParamArray values() As Object) As Object
        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = CreateCommand(sqlCommandText, values)
            Return oCommand.ExecuteScalar()
        Catch ex As Exception
            Return Nothing
        Finally
            oCommand = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the same statement as DeleteCADFileIDFromModelID but takes an integer, so no string
    ''' conversion can fail.
    ''' </summary>
    Public Function DeleteAllCADFileLink(ByVal modelCodeID As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Delete From ComponentCADFile Where CompID = " & modelCodeID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' The ID is compared with CADFiles.subFolderID, so it expects a subfolder ID. Only whether any
    ''' row exists is checked, and any exception reads as False.
    ''' </summary>
    Public Function isFolderAttached(ByVal FolderID As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = " Select subFolderID from CADFiles where subFolderID =" & FolderID

        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            Using oReader As OleDbDataReader = oCommand.ExecuteReader()
                If oReader.HasRows = False Then
                    Return False
                End If
            End Using
            Return True
        Catch ex As Exception
            Return False
        Finally
            oCommand = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same joins as GetLinkDataByModelCodeID without the component filter. It adds CompId
    ''' and sorts by it, so each component's links come out together.
    ''' </summary>
    Public Function GetAllLinkCADFileData() As DataTable
        Dim sqlSelectCommand As String = "Select ComponentCADFile.CompId, CADFiles.ID,FileName,CategoryName,FolderName, FolderPath,isWebFolder"
        sqlSelectCommand = sqlSelectCommand + " From CADFiles, Category, ComponentCADFile, SubFolders, FolderPath "
        sqlSelectCommand = sqlSelectCommand + " Where Category.CategoryID = CADFiles.CategoryID And CADFiles.ID = ComponentCADFile.FileID "
        sqlSelectCommand = sqlSelectCommand + " and CADFiles.SubFolderID = SubFolders.SubFolderID and SubFolders.FolderId = FolderPath.ID"
        sqlSelectCommand = sqlSelectCommand + " Order By ComponentCADFile.CompId "

        Return FillUsingAdapterAndReturnDataTable(sqlSelectCommand, "LinkedData")
    End Function
End Class
