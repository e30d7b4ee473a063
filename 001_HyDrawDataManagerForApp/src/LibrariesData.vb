' Wraps one OleDb connection, oConn, to a symbol library database: an Access file or a SQL Server
' catalog, chosen in the constructor. It reads and edits two tables: GN_PAGEDATA holds one row per
' symbol keyed by DrawingName, and MenuData holds the folder tree linked through NodeID and
' ParentID. Many reads build SQL text and go through FillUsingAdapterAndReturnDataTable or the
' ExecuteScalar helpers, which turn errors into Nothing or zero. Many writes go through
' TransactedCommandExicuteNonQuery, which runs each statement in its own transaction and reports
' success as a Boolean. Date literals are written per backend, some methods add missing columns or
' tables on the fly, and the Import methods point oConn at another Access file for one call and
' then restore it.
Imports System.IO
Imports System.Data.OleDb
Imports System.Globalization
Imports VestLocalization

''' <summary>
''' Instances are meant to be disposed when done: Dispose disposes the gen-data object and closes
''' oConn. CloseConnection can also be called on its own to release the connection early.
''' </summary>
Public Class LibrariesData
    Implements IDisposable

    ''' <summary>
    ''' Public and replaced by the Import methods. AddNewSymbolDataNewImport, AddMenuItemImport,
    ''' UpdatePageDataNewImport and FillUsingAdapterAndReturnDataTableForImportLibrary point it
    ''' at the Access file passed in, close it, and then restore the previous connection.
    ''' </summary>
    Public oConn As System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' Created at the end of the constructor, and only after the connection opened. It supplies
    ''' GetApplicationID and IsChildLibrary to the symbol methods. It stays Nothing after any failed
    ''' connect, which Dispose checks for.
    ''' </summary>
    Private mvarHyDrawGenData As HyDrawGenData
    Private mvarComponentData As ComponentData
    ''' <summary>
    ''' Looks up localized message text by key for every message box raised in this class.
    ''' </summary>
    Private oResManager As New ResManager
    ''' <summary>
    ''' Set on the first Dispose(True) call; the cleanup in Dispose(Boolean) does not test it.
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' Shared across all instances, so CheckDisplayOrder's column check runs once per process, even
    ''' when later instances open a different library file.
    ''' </summary>
    Public Shared IsDisplayOrderChecked As Boolean
    ''' <summary>
    ''' Data folder from the constructor, handed on to the ComponentData that AddNewSymbolData
    ''' creates.
    ''' </summary>
    Private mvrDataFolder As String
    ''' <summary>
    ''' Utility object from the constructor, used late-bound. GetDate creates one when it is Nothing
    ''' and reads UseSQLLibrary from it, and it is handed on to ComponentData.
    ''' </summary>
    Private mvrHyDrawUtility As Object
    ''' <summary>
    ''' Shared list of database names whose existence check failed after a connection error. With
    ''' showMsg 0, a listed name skips the existence check and falls through to the generic error
    ''' message.
    ''' </summary>
    Private Shared PrevLibName As New List(Of String)

    ''' <summary>
    ''' Disposes mvarHyDrawGenData when present and closes the connection. Both steps run whether
    ''' disposing is True or False, and on every call.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                disposed = True
            End If
        End If
        If mvarHyDrawGenData IsNot Nothing Then
            mvarHyDrawGenData.Dispose()
        End If
        CloseConnection()
    End Sub
    ''' <summary>
    ''' Closes oConn and sets it to Nothing, so a second call leaves the connection untouched. It
    ''' then asks OleDb to release its object pool. Exceptions from either step are swallowed, so
    ''' callers never see a failure here.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            If oConn IsNot Nothing Then
                oConn.Close()
                ComponentData.Log("After Lirbary Con Close")
                oConn = Nothing
            End If
            ' Runs even when oConn was already Nothing, so the pool release is attempted on every
            ' call.
            OleDbConnection.ReleaseObjectPool()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' This object will be cleaned up by the Dispose method.
        ' Therefor, you should call GC.SupressFinalize to
        ' take this object off the finalization queue
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Reads the backend choice and SQL credentials from the given utility object, or from a new
    ''' CUtility when none is passed. It then builds an Access or SQL Server connection string and
    ''' opens oConn. If reading those settings throws, Access is used with empty server values. Each
    ''' caught connection failure logs, may show one message box, and returns with mvarHyDrawGenData
    ''' unset. showMsg only affects the generic failure path: 1 checks the database, 0 checks SQL
    ''' databases not in PrevLibName, and other values go straight to the message.
    ''' </summary>
    Public Sub New(ByVal libraryDataPath As String, ByVal DataFolder As String, Optional ByVal HydrawUtility As Object = Nothing, Optional ByVal showMsg As Short = 0)
        mvrDataFolder = DataFolder
        mvrHyDrawUtility = HydrawUtility
        Try
            If HydrawUtility Is Nothing Then

                ' Without a caller-supplied utility, a new CUtility goes into outility, which the
                ' date-search methods read later.
                outility = New HyDrawLibraryManager_Utility.CUtility
                UseSQLLibrary = outility.UseSQLLibrary
                SQLServerName = outility.SQLServerName
                SQLUserName = outility.SQLUserName
                SQLPassword = outility.SQLPassword
            Else
                UseSQLLibrary = HydrawUtility.UseSQLLibrary
                SQLServerName = HydrawUtility.SQLServerName
                SQLUserName = HydrawUtility.SQLUserName
                SQLPassword = HydrawUtility.SQLPassword
            End If
        Catch ex As Exception
            ' Any failure while reading the settings selects Access with empty SQL server values.
            UseSQLLibrary = False
            SQLServerName = String.Empty
            SQLUserName = String.Empty
            SQLPassword = String.Empty
        End Try
        Dim ConnectionString As String = String.Empty
        ' The database name is the file name with .mdb removed. It serves as the SQL catalog and
        ' as the name in the existence checks: C:\Libs\Pumps.mdb gives Pumps. Replace is
        ' case-sensitive, so a .MDB extension stays in the name.
        Dim DBName As String = Path.GetFileName(libraryDataPath).Replace(".mdb", "")

        Dim userName, password As String
        userName = String.Empty
        password = String.Empty
        If Not UseSQLLibrary Then 'Access
            ' On Access, libraryDataPath is the file itself, and a non-empty DataFolder is also
            ' stored in DataFodlerPath.
            If DataFolder <> String.Empty Then DataFodlerPath = DataFolder
            ConnectionString = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" + libraryDataPath
        Else
            ' The stored SQL user name and password go through DecryptText, after SetEncryptor,
            ' before they are placed in the connection string.
            SetEncryptor()
            userName = DecryptText(SQLUserName)
            password = DecryptText(SQLPassword)
            ConnectionString = "Provider= SQLOLEDB; Data Source=" & SQLServerName & "; Initial Catalog=" & DBName & "; User id=" & userName & "; Password=" & password & ";"
        End If
        Try
            oConn = New OleDbConnection(ConnectionString)
            oConn.Open()
            Dim LoggedConnectionString As String = ConnectionString
            ' The decrypted password is masked before logging. An empty password is skipped
            ' because String.Replace throws when asked to replace an empty string.
            If password <> String.Empty Then LoggedConnectionString = ConnectionString.Replace(password, "****")
            ComponentData.Log("LibrariesData Connection Stirng = " & LoggedConnectionString)
        Catch ex As System.InvalidOperationException
            ComponentData.Log("Library Opex " + ex.Message)
            ' While ConnErrorMsgShown stays True, no further connection dialog is raised from this
            ' constructor, so failing libraries do not stack message boxes.
            If Not ConnErrorMsgShown Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & oResManager.GetString("MicrosoftAccessDatabaseEngine201064BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & oResManager.GetString("MicrosoftAccessDatabaseEngine201032BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
            Exit Sub
        Catch ex As System.Runtime.InteropServices.SEHException
            ComponentData.Log("SHEex" + ex.Message)
            If Not ConnErrorMsgShown Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    Dim ErrMsg As String
                    If Is32BitAccess() Then
                        ErrMsg = oResManager.GetString("YouAreUsing32BitMicrosoftAccessDriverIn64BitOperatingSystemPleaseReconfigure64BitMicrosoftAccessDriverAndTryAgain")
                    Else
                        ErrMsg = oResManager.GetString("PleaseMakeSure32BitMicrosoftOfficeIsNotInstalledAsThisWillCauseConfigurationInconsistenciesWithThe64BitMicrosoftAccessDriverUsedInTheProgram")
                    End If
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & Environment.NewLine & ErrMsg, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
            Exit Sub
        Catch ex As Exception
            If showMsg = 1 Then
                If Not CheckDBExistence(DBName, userName, password) Then
                    PrevLibName.Add(DBName)
                    Exit Sub
                End If
            ElseIf showMsg = 0 Then
                If Not PrevLibName.Contains(DBName) And UseSQLLibrary Then
                    If DBName.ToLowerInvariant().Contains("subsystem") Then
                        If Not IsLoginFailMsgShownSubSys Then
                            If Not CheckDBExistence(DBName, userName, password) Then
                                PrevLibName.Add(DBName)
                                Exit Sub
                            End If
                        End If
                    Else
                        If Not CheckDBExistence(DBName, userName, password) Then
                            PrevLibName.Add(DBName)
                            Exit Sub
                        End If
                    End If
                End If
            End If
            If Not ConnErrorMsgShown Then
                ConnErrorMsgShown = True
                MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
            End If
            ComponentData.Log("ex" + ex.Message)
            Exit Sub
        End Try
        ' Reached only after a successful Open; every failure branch above exits first.
        mvarHyDrawGenData = New HyDrawGenData(DataFolder, HydrawUtility, 0)
    End Sub
    ''' <summary>
    ''' True when at least one GN_PAGEDATA row sits in the folder. A failed count comes back as 0
    ''' and reads as False, and DeleteNodeRecursively takes False as leave to delete the folder.
    ''' </summary>
    Public Function isNodeLinkedSymbol(ByVal NodeID As Integer) As Boolean
        CheckDisplayOrder()
        Dim sqlCommandText As String = "SELECT Count(*) FROM GN_PAGEDATA where NodeID=" & NodeID
        Dim count As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If count = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Counts rows with exactly this DrawingName. On an exception the Try falls through and the
    ''' function returns 0, the Integer default, which IsSymbolExist reads as absent.
    ''' </summary>
    Public Function GetCountByDrawingName(ByVal DrawingName As String) As Integer
        Dim sqlCommandText As String = "Select count(*) from GN_PAGEDATA where DrawingName='" & EscapeSqlText(DrawingName) & "'"
        Using oCommand As New OleDbCommand(sqlCommandText, oConn)
            Try
                Return CType(oCommand.ExecuteScalar(), Integer)
            Catch ex As Exception
            End Try
        End Using
    End Function

    ''' <summary>
    ''' One row per GN_PAGEDATA row, duplicates included, or Nothing on error.
    ''' </summary>
    Public Function GetDrawingNames() As DataTable
        Dim sqlCommandText As String = "Select DrawingName from GN_PAGEDATA"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "DrawingNames")
    End Function

    ''' <summary>
    ''' Builds a WHERE from up to three filters joined by and. The date range applies when
    ''' StartDate's year is after 2008 and not after the current year. The type filter applies when
    ''' ComponentTypeID is 0 or more, and the name list when SearchInSymbols has rows. A StartDate
    ''' in 2008 or Date.MinValue drops the date filter; ComponentTypeID -1 drops the type. With no
    ''' filter left the text ends in where order by, the fill fails and Nothing comes back.
    ''' </summary>
    Public Function SearchForSymbols(ByVal StartDate As Date, ByVal EndDate As Date, ByVal ComponentTypeID As Integer, ByVal SearchInSymbols As DataTable) As DataTable
        Dim sqlCommandText As String = "Select * from GN_PAGEDATA where "
        Dim IsPreviousConditionExists As Boolean = False
        ' A new DateTimeFormatInfo is culture-independent, so the Access branch writes MM/dd/yyyy
        ' HH:mm:ss. 5 March 2021 14:07:09 becomes #03/05/2021 14:07:09#, which Access reads month
        ' first.
        Dim dateFormat As New DateTimeFormatInfo
        If StartDate.Year <= Today.Year And StartDate.Year > 2008 Then
            ' Reads outility.UseSQLLibrary rather than the UseSQLLibrary value the constructor
            ' copied; the three Fetch methods below do the same.
            If outility.UseSQLLibrary Then
                sqlCommandText = sqlCommandText & " DateModified >= '" & GetDate(StartDate) & "' and DateModified <= '" & GetDate(EndDate) & "'"
            Else
                sqlCommandText = sqlCommandText & " DateModified >= #" & StartDate.ToString(dateFormat) & "# and DateModified <= #" & EndDate.ToString(dateFormat) & "#"
            End If
            IsPreviousConditionExists = True
        End If
        If ComponentTypeID >= 0 Then
            If IsPreviousConditionExists Then
                sqlCommandText = sqlCommandText & " and ComponentTypeID = " & ComponentTypeID
            Else
                sqlCommandText = sqlCommandText & " ComponentTypeID = " & ComponentTypeID
            End If
            IsPreviousConditionExists = True
        End If
        If SearchInSymbols IsNot Nothing Then
            ' The first SymbolName opens the IN list and each further row adds a comma and its
            ' name. Rows A, B and C give DrawingName IN (A,B,C), each name as AddQuotes returns
            ' it. EndDate gets no range check of its own.
            If SearchInSymbols.Rows.Count > 0 Then
                If IsPreviousConditionExists Then
                    sqlCommandText = sqlCommandText & " and DrawingName IN (" & AddQuotes(SearchInSymbols.Rows(0).Item("SymbolName"))
                Else
                    sqlCommandText = sqlCommandText & " DrawingName IN (" & AddQuotes(SearchInSymbols.Rows(0).Item("SymbolName"))
                End If
                If SearchInSymbols.Rows.Count > 1 Then
                    For i = 1 To SearchInSymbols.Rows.Count - 1
                        sqlCommandText = sqlCommandText & "," & AddQuotes(SearchInSymbols.Rows(i).Item("SymbolName"))
                    Next
                End If
                sqlCommandText = sqlCommandText & ")"
            End If
        End If
        sqlCommandText = sqlCommandText & " order by DateModified"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "Symbols")
    End Function

    ''' <summary>
    ''' Filters by ComponentTypeId alone. Several IDs become an IN list and one becomes an equality:
    ''' {3, 7, 9} gives ComponentTypeId in ( 3,7,9). An empty array leaves the WHERE without a
    ''' condition, so the fill fails and Nothing is returned.
    ''' </summary>
    Public Function SearchSymbols(ByVal ComponentTypeID() As Integer) As DataTable
        Dim sqlCommandText As String = "Select * from GN_PAGEDATA where "
        Dim bexists As Boolean = False
        Dim dateFormat As New DateTimeFormatInfo

        If ComponentTypeID.Length > 1 Then
            Dim ids As String
            ' Assigning the Integer to the String stores its digits, and the loop appends the
            ' remaining IDs the same way.
            ids = ComponentTypeID(0)
            For i As Integer = 1 To ComponentTypeID.Length - 1
                ids = ids & "," & ComponentTypeID(i)
            Next
            sqlCommandText = sqlCommandText & " ComponentTypeId in ( " & ids & ")"
        ElseIf ComponentTypeID.Length = 1 Then
            sqlCommandText = sqlCommandText & " ComponentTypeId = " & ComponentTypeID(0)
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "Symbols")
    End Function
    ''' <summary>
    ''' Returns rows changed after LastModifiedDate that were created before it, so rows created
    ''' since are left out. FetchNewSymbolsTable returns those by DateCreated.
    ''' </summary>
    Public Function FetchModifiedSymbolsTable(ByVal LastModifiedDate As Date) As DataTable
        Dim dateFormat As New DateTimeFormatInfo
        Dim sqlCommandText As String
        If outility.UseSQLLibrary Then
            sqlCommandText = "Select * from GN_PAGEDATA where DateModified > '" & GetDate(LastModifiedDate) & "' and DateCreated < '" & GetDate(LastModifiedDate) & "'"
        Else
            sqlCommandText = "Select * from GN_PAGEDATA where DateModified > #" & LastModifiedDate.ToString(dateFormat) & "# and DateCreated < #" & LastModifiedDate.ToString(dateFormat) & "#"
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageDataMod")
    End Function
    ''' <summary>
    ''' Uses the same cut as FetchModifiedSymbolsTable without the DateCreated bound, so a row
    ''' created after the date also appears when its DateModified is later.
    ''' </summary>
    Public Function FetchOnlyModifiedSymbolsTable(ByVal LastModifiedDate As Date) As DataTable 'ONLY GETS Modified DATA
        Dim dateFormat As New DateTimeFormatInfo
        Dim sqlCommandText As String
        If outility.UseSQLLibrary Then
            sqlCommandText = "Select * from GN_PAGEDATA where DateModified > '" & GetDate(LastModifiedDate) & "'"
        Else
            sqlCommandText = "Select * from GN_PAGEDATA where DateModified > #" & LastModifiedDate.ToString(dateFormat) & "#"
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageDataMod")
    End Function
    ''' <summary>
    ''' Returns rows whose DateCreated is after CreatedDate, with the date written per backend as in
    ''' the other filters.
    ''' </summary>
    Public Function FetchNewSymbolsTable(ByVal CreatedDate As Date) As DataTable
        Dim dateFormat As New DateTimeFormatInfo
        Dim sqlCommandText As String
        If outility.UseSQLLibrary Then
            sqlCommandText = "Select * from GN_PAGEDATA where DateCreated > '" & GetDate(CreatedDate) & "'"
        Else
            sqlCommandText = "Select * from GN_PAGEDATA where DateCreated > #" & CreatedDate.ToString(dateFormat) & "#"
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageDataNew")
    End Function
    ''' <summary>
    ''' Reads one Update_Date from Last_Import_Info; the flag picks the Server_Time or
    ''' Server_Time_DWG row. A missing row returns Nothing. A NULL fails the conversion inside the
    ''' Try, and any error also returns Nothing. Either way the caller gets the Date default, 1
    ''' January 0001.
    ''' </summary>
    Public Function GetLastImportServerDate(ByVal ForVisioSymbols As Boolean) As Date
        Dim sqlCommandText As String
        If ForVisioSymbols Then
            sqlCommandText = "Select Update_Date from Last_Import_Info where Item_Name='Server_Time'"
        Else
            sqlCommandText = "Select Update_Date from Last_Import_Info where Item_Name='Server_Time_DWG'"
        End If
        Try
            Dim oCmd As OleDbCommand = New OleDbCommand(sqlCommandText, oConn)
            Return oCmd.ExecuteScalar
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as GetLastImportServerDate for the client-time rows of Last_Import_Info, with
    ''' the same 1 January 0001 result on a missing row, NULL or error.
    ''' </summary>
    Public Function GetLastImportDate(ByVal ForVisioSymbols As Boolean) As Date
        Dim sqlCommandText As String
        If ForVisioSymbols Then
            sqlCommandText = "Select Update_Date from Last_Import_Info where Item_Name='Update_Client_Time'"
        Else
            sqlCommandText = "Select Update_Date from Last_Import_Info where Item_Name='Update_Client_Time_DWG'"
        End If
        Try
            Dim oCmd As OleDbCommand = New OleDbCommand(sqlCommandText, oConn)
            Return oCmd.ExecuteScalar
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads Last_Update_Info instead of Last_Import_Info. Its server rows hold the updateDate
    ''' passed to UpdateDateInLastUpdateInfo or its DWG variant.
    ''' </summary>
    Public Function GetLastUpdateServerDate(ByVal ForVisioSymbols As Boolean) As Date
        Dim sqlCommandText As String
        If ForVisioSymbols Then
            sqlCommandText = "Select Update_Date from Last_Update_Info where Item_Name='Server_Time'"
        Else
            sqlCommandText = "Select Update_Date from Last_Update_Info where Item_Name='Server_Time_DWG'"
        End If
        Try
            Dim oCmd As OleDbCommand = New OleDbCommand(sqlCommandText, oConn)
            Return oCmd.ExecuteScalar
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Client-time counterpart of GetLastUpdateServerDate. The Using block disposes the command
    ''' after the value is taken, and errors still give the Date default.
    ''' </summary>
    Public Function GetLastUpdateDate(ByVal ForVisioSymbols As Boolean) As Date
        Dim sqlCommandText As String
        If ForVisioSymbols Then
            sqlCommandText = "Select Update_Date from Last_Update_Info where Item_Name='Update_Client_Time'"
        Else
            sqlCommandText = "Select Update_Date from Last_Update_Info where Item_Name='Update_Client_Time_DWG'"
        End If

        Using oCmd As OleDbCommand = New OleDbCommand(sqlCommandText, oConn)
            Try
                Return oCmd.ExecuteScalar
            Catch ex As Exception
                Return Nothing
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Selects every row whose DrawingName is in the 1-based Collection, with quotes doubled: names
    ''' A and O'Neil give IN ('A','O''Neil'). An empty collection gives IN (), which fails, and
    ''' Nothing is returned.
    ''' </summary>
    Public Function FetchDataTablebyDrawingNames(ByVal DrawingNames As Microsoft.VisualBasic.Collection) As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select * FROM GN_PAGEDATA WHERE DrawingName IN ("
        Dim count As Integer = DrawingNames.Count
        For i As Integer = 1 To count
            If i <> 1 Then
                sqlCommandText = sqlCommandText + ","
            End If
            sqlCommandText = sqlCommandText & "'" & EscapeSqlText(DrawingNames(i)) & "'"
        Next
        sqlCommandText = sqlCommandText + ")"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "tempTable")
    End Function

    ''' <summary>
    ''' Counts MenuData rows with this FolderID text and gives 0 on any error. The Finally disposes
    ''' the command and forces a full garbage collection on every call.
    ''' </summary>
    Public Function GetRowCountInMenuData(ByVal folderID As String) As Integer
        Dim sqlCommandText As String = "Select count(*) from MenuData where FolderID = '" & EscapeSqlText(folderID) & "'"
        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            Return CType(oCommand.ExecuteScalar(), Integer)
        Catch ex As Exception
            Return 0
        Finally
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
            oCommand = Nothing
            GC.Collect()
        End Try
    End Function
    ''' <summary>
    ''' Returns the NodeID of the first row with this FolderID, reopening oConn if it was closed. No
    ''' row gives Nothing, which CType turns into 0. A NULL or any error also gives 0, so 0 does not
    ''' tell a missing folder from a failure.
    ''' </summary>
    Public Function GetNodeIdFromMenuData(ByVal FolderID As String) As Integer
        Dim sqlCommandText As String = "Select NodeID from MenuData where FolderID = '" & EscapeSqlText(FolderID) & "'"
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            Using oCommand As New OleDbCommand(sqlCommandText, oConn)
                Return CType(oCommand.ExecuteScalar(), Integer)
            End Using
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns the NodeID of whichever GN_PAGEDATA row the provider yields first, as the query has
    ''' neither filter nor order. An empty table gives 0 through the Nothing conversion, and an
    ''' error returns 0.
    ''' </summary>
    Public Function GetNodeIdFromPageData() As Integer

        Dim sqlCommandText As String = "Select NodeID from GN_PAGEDATA "
        Try
            Dim oCmd As OleDbCommand = New OleDbCommand(sqlCommandText, oConn)
            Return oCmd.ExecuteScalar
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Inserts a folder with a caller-supplied SortOrder and FolderID. ChangeFolderIDDataType runs
    ''' first so that MenuData has a FolderID column. The insert runs in its own transaction, and
    ''' the Boolean is its success.
    ''' </summary>
    Public Function AddMenuItem(ByVal ParentNodeID As Integer, ByVal NodeName As String, ByVal IsStackable As Boolean, ByVal SortOrder As Integer, ByVal FolderID As String) As Boolean
        ChangeFolderIDDataType()

        Dim sqlCommandText As String
        ' On SQL Server the N before the quoted name marks a national (Unicode) literal, so
        ' non-Latin folder names keep their characters. The Access text carries no prefix.
        If UseSQLLibrary Then
            sqlCommandText = "Insert into MenuData (NodeName,ParentID, IsStackable,SortOrder,FolderID) values(N" & AddQuotes(NodeName) & ", " & ParentNodeID & "," & GetBooleanValue(IsStackable) & "," & SortOrder & ", '" & EscapeSqlText(FolderID) & "')"
        Else
            sqlCommandText = "Insert into MenuData (NodeName,ParentID, IsStackable,SortOrder,FolderID) values(" & AddQuotes(NodeName) & ", " & ParentNodeID & "," & GetBooleanValue(IsStackable) & "," & SortOrder & ", '" & EscapeSqlText(FolderID) & "')"
        End If
        If TransactedCommandExicuteNonQuery(sqlCommandText) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Makes sure MenuData has a FolderID column before menu inserts. A full read gives the column
    ''' list. If FolderID is missing, Columns returns Nothing, the DataType access throws, and the
    ''' Catch adds the column with GetDataType("GUID"). The table is then read again for its type.
    ''' When that type is System.Guid the column is altered to GetDataType("GUID"), and a failure of
    ''' that ALTER is ignored.
    ''' </summary>
    Private Sub ChangeFolderIDDataType()
        Dim sqlCommandText As String
        Dim oCommand As System.Data.OleDb.OleDbCommand
        Dim oType As Type = Nothing
        sqlCommandText = "Select * from MenuData"
        oCommand = New System.Data.OleDb.OleDbCommand(sqlCommandText, oConn)
        Dim oDataTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "tempMenuData")
        ' A failed first read leaves nothing to inspect, so the caller's insert goes ahead without
        ' the check.
        If oDataTable Is Nothing Then
            Exit Sub
        End If
        Try
            oType = oDataTable.Columns("FolderID").DataType
        Catch ex As Exception
            Dim sqlCommand = "Alter Table MenuData add Column FolderID " & GetDataType("GUID")
            oCommand = New System.Data.OleDb.OleDbCommand(sqlCommand, oConn)
            oCommand.ExecuteNonQuery()
        Finally
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
            oCommand = Nothing
        End Try

        ' oType stays Nothing only when the Catch added the column, so the re-read picks up the
        ' new type. If this second read returns Nothing, the Columns access throws to the caller.
        If oType Is Nothing Then
            sqlCommandText = "Select * from MenuData"
            oCommand = New System.Data.OleDb.OleDbCommand(sqlCommandText, oConn)
            oDataTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "tempMenuData")
            oType = oDataTable.Columns("FolderID").DataType
        End If
        ' The type name is upper-cased under a fixed culture, so the comparison does not depend on
        ' the user's locale, such as the Turkish dotted I.
        If oType.ToString.ToUpper(New CultureInfo("en-US")) = "SYSTEM.GUID" Then
            Try
                Dim sqlCommand = "Alter Table MenuData Alter Column FolderID " & GetDataType("GUID")
                oCommand = New System.Data.OleDb.OleDbCommand(sqlCommand, oConn)
                oCommand.ExecuteNonQuery()
            Catch ex As Exception
            Finally
                If oCommand IsNot Nothing Then
                    oCommand.Dispose()
                End If
                oCommand = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves a folder under a new parent. OleDb binds ? placeholders by position, so NewParentID
    ''' must come before NodeID to match ParentID= ? then NodeID=?. The helper's success flag is
    ''' discarded.
    ''' </summary>
    Public Sub ChangeParentFolder(ByVal NewParentID As String, ByVal NodeID As String)

        Dim sqlCommandText As String
        sqlCommandText = "Update MenuData set ParentID= ? where NodeID=?"
        TransactedCommandExicuteNonQuery(sqlCommandText, NewParentID, NodeID)

    End Sub
    ''' <summary>
    ''' Overwrites the descriptive columns of the row with this DrawingName, with dates as quoted
    ''' GetDate text on both backends. It runs outside a transaction, so an exception from
    ''' ExecuteNonQuery reaches the caller. Zero matching rows is not reported.
    ''' </summary>
    Public Sub UpdatePageData(ByVal DrawingName As String, ByVal NodeID As Integer, ByVal Path As String, ByVal IsStackable As Boolean, ByVal ComponentTypeID As Integer, ByVal ApplicationID As Integer, ByVal DateCreated As Date, ByVal DateModified As Date)
        Dim oCmd As OleDbCommand
        Dim sqlCommandText As String
        sqlCommandText = "Update GN_PAGEDATA set NodeID=" & NodeID & ", Path='" & EscapeSqlText(Path) & "',IsStackable=" & GetBooleanValue(IsStackable) & ",ComponentTypeID=" & ComponentTypeID & ",ApplicationID=" & ApplicationID & ",DateCreated ='" & GetDate(DateCreated) & "' ,DateModified= '" & GetDate(DateModified) & "'  where DrawingName='" & EscapeSqlText(DrawingName) & "'"
        oCmd = New OleDbCommand(sqlCommandText, oConn)
        oCmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Inserts a symbol from application and component type names. The application name maps to an
    ''' ID through mvarHyDrawGenData, then the type name maps to an ID within that application
    ''' through a short-lived ComponentData. DateCreated and DateModified get the same current time.
    ''' mvarHyDrawGenData exists only after a successful constructor.
    ''' </summary>
    Public Function AddNewSymbolData(ByVal DrawingName As String, ByVal NodeID As Integer, ByVal path As String, ByVal ComponentType As String, ByVal Application As String, ByVal IsStackable As Boolean) As Boolean
        Dim ComponentTypeId As Integer
        Dim ApplicationId As Integer
        Dim oComponentData As New ComponentData(mvrDataFolder, mvrHyDrawUtility, 0)
        ApplicationId = mvarHyDrawGenData.GetApplicationID(Application)
        ComponentTypeId = oComponentData.GetCompTypeIDFromCompType(ComponentType, ApplicationId)
        oComponentData.Dispose()
        oComponentData = Nothing
        Dim oDate As DateTime = Date.Now
        Dim sqlCommandText As String
        sqlCommandText = "Insert Into GN_PAGEDATA (DrawingName, NodeID, Path, ComponentTypeID, ApplicationID, isStackable, DateCreated, DateModified) Values("
        sqlCommandText = sqlCommandText + AddQuotes(DrawingName) & "," & NodeID & "," & AddQuotes(path) & "," & ComponentTypeId & "," & ApplicationId & "," & GetBooleanValue(IsStackable) & ",'" & GetDate(oDate) & "','" & GetDate(oDate) & "')"
        Return TransactedCommandExicuteNonQuery(sqlCommandText)

    End Function
    ''' <summary>
    ''' Inserts a symbol with caller-supplied IDs and both dates; the SortOrder argument goes into
    ''' the DisplayOrder column.
    ''' </summary>
    Public Function AddNewSymbolData(ByVal DrawingName As String, ByVal NodeID As Integer, ByVal path As String, ByVal ApplicationID As Integer, ByVal ComponentTypeId As Integer, ByVal IsStackable As Boolean, ByVal dateCreated As Date, ByVal dateModified As Date, ByVal SortOrder As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Insert Into GN_PAGEDATA (DrawingName, NodeID, Path, ComponentTypeID, ApplicationID, isStackable, DateCreated, DateModified, DisplayOrder) Values("
        sqlCommandText = sqlCommandText + AddQuotes(DrawingName) & "," & NodeID & "," & AddQuotes(path) & "," & ComponentTypeId & "," & ApplicationID & "," & GetBooleanValue(IsStackable) & ",'" & GetDate(dateCreated) & "',' " & GetDate(dateModified) & " '," & SortOrder & ")"
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Adds VESTModified and ModifiedBy to the previous overload's columns, so the table must
    ''' already have them. CheckMissingColumnAndInsert or CheckMissingColumnAndInsertNew adds them
    ''' when missing.
    ''' </summary>
    Public Function AddNewSymbolDataNew(ByVal DrawingName As String, ByVal NodeID As Integer, ByVal path As String, ByVal ApplicationID As Integer, ByVal ComponentTypeId As Integer, ByVal IsStackable As Boolean, ByVal dateCreated As Date, ByVal dateModified As Date, ByVal SortOrder As Integer, ByVal VESTModified As Date, ByVal ModifiedBy As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Insert Into GN_PAGEDATA (DrawingName, NodeID, Path, ComponentTypeID, ApplicationID, isStackable, DateCreated, DateModified,  DisplayOrder,VESTModified,ModifiedBy) Values("
        sqlCommandText = sqlCommandText + AddQuotes(DrawingName) & "," & NodeID & "," & AddQuotes(path) & "," & ComponentTypeId & "," & ApplicationID & "," & GetBooleanValue(IsStackable) & ",'" & GetDate(dateCreated) & "',' " & GetDate(dateModified) & " '," & SortOrder & " , '" & GetDate(VESTModified) & "' , " & AddQuotes(ModifiedBy) & ")"
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Switches oConn to the Access file at StrPath for this insert and closes it afterwards.
    ''' The previous connection is then restored to oConn.
    ''' </summary>
    Public Function AddNewSymbolDataNewImport(ByVal DrawingName As String, ByVal NodeID As Integer, ByVal path As String, ByVal ApplicationID As Integer, ByVal ComponentTypeId As Integer, ByVal IsStackable As Boolean, ByVal dateCreated As Date, ByVal dateModified As Date, ByVal SortOrder As Integer, ByVal VESTModified As Date, ByVal ModifiedBy As String, ByVal StrPath As String) As Boolean
        Dim ConnectionString As String = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" & StrPath
        Dim LibConn As OleDbConnection = oConn
        Dim ImportConn As New OleDbConnection(ConnectionString)
        ' Open runs before oConn is swapped, so a failed Open throws with oConn still on the
        ' library. TransactedCommandExicuteNonQuery catches its own errors, so once the swap has
        ' happened the close and restore below run.
        ImportConn.Open()
        oConn = ImportConn

        Dim sqlCommandText As String
        sqlCommandText = "Insert Into GN_PAGEDATA (DrawingName, NodeID, Path, ComponentTypeID, ApplicationID, isStackable,DateCreated,DateModified, DisplayOrder,VESTModified,ModifiedBy) Values("
        sqlCommandText = sqlCommandText + AddQuotes(DrawingName) & "," & NodeID & "," & AddQuotes(path) & "," & ComponentTypeId & "," & ApplicationID & "," & GetBooleanValue(IsStackable) & ",'" & GetDate(dateCreated) & "','" & GetDate(dateModified) & "'," & SortOrder & " , '" & GetDate(VESTModified) & "' , " & AddQuotes(ModifiedBy) & ")"
        Dim isInserted As Boolean = TransactedCommandExicuteNonQuery(sqlCommandText)
        oConn.Close()
        oConn = LibConn
        Return isInserted

    End Function

    ''' <summary>
    ''' Stamps Server_Time with updateDate and Update_Client_Time with the local clock in
    ''' Last_Update_Info. An UPDATE that matches no row does not throw, so True comes back even when
    ''' those rows are absent. The Catch runs only when a statement fails, for example because the
    ''' table does not exist.
    ''' </summary>
    Public Function UpdateDateInLastUpdateInfo(ByVal updateDate As Date) As Boolean
        Dim sqlCommandText As String
        Dim dateFormat As New DateTimeFormatInfo
        Dim oCommand As OleDbCommand
        Try
            If UseSQLLibrary Then
                sqlCommandText = "Update Last_Update_Info set Update_Date='" & GetDate(updateDate) & "' where Item_Name='Server_Time'"
            Else
                sqlCommandText = "Update Last_Update_Info set Update_Date=#" & updateDate.ToString(dateFormat) & "# where Item_Name='Server_Time'"
            End If
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            oCommand.ExecuteNonQuery()
            If UseSQLLibrary Then
                sqlCommandText = "Update Last_Update_Info set Update_Date='" & GetDate(Date.Now) & "' where Item_Name='Update_Client_Time'"
            Else
                sqlCommandText = "Update Last_Update_Info set Update_Date=#" & Date.Now.ToString(dateFormat) & "# where Item_Name='Update_Client_Time'"
            End If
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            oCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            ' Fallback: creates the table and seeds all four rows, the Visio and DWG server and
            ' client times, so later updates and the Get methods find rows for either kind. If the
            ' table already exists the CREATE throws, the inner Catch swallows it, and the
            ' function ends without a Return, giving False.
            Try
                sqlCommandText = "Create table Last_Update_Info(Item_Name char(25),Update_Date Date)"
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Server_Time','" & GetDate(updateDate) & "')"

                Else
                    sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Server_Time',#" & updateDate.ToString(dateFormat) & "#)"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Update_Client_Time','" & GetDate(Date.Now) & "')"
                Else
                    sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Update_Client_Time',#" & Date.Now.ToString(dateFormat) & "#)"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Server_Time_DWG','" & GetDate(updateDate) & "')"

                Else
                    sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Server_Time_DWG',#" & updateDate.ToString(dateFormat) & "#)"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Update_Client_Time_DWG','" & GetDate(Date.Now) & "')"
                Else
                    sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Update_Client_Time_DWG',#" & Date.Now.ToString(dateFormat) & "#)"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                Return True
            Catch ex1 As Exception
            End Try
        End Try
    End Function
    ''' <summary>
    ''' DWG variant for Last_Import_Info. Both the server and client rows get the current time,
    ''' taken once into updateDate for the server rows. The fallback creates Last_Import_Info and
    ''' seeds the same four rows as UpdateDateInLastUpdateInfo.
    ''' </summary>
    Public Function UpdateDateInLastImportInfoForDWG() As Boolean
        Dim sqlCommandText As String
        Dim dateFormat As New DateTimeFormatInfo
        Dim oCommand As OleDbCommand
        Dim updateDate As DateTime = DateTime.Now
        Try
            If UseSQLLibrary Then
                sqlCommandText = "Update Last_Import_Info set Update_Date='" & GetDate(updateDate) & "' where Item_Name='Server_Time_DWG'"
            Else
                sqlCommandText = "Update Last_Import_Info set Update_Date=#" & updateDate.ToString(dateFormat) & "# where Item_Name='Server_Time_DWG'"
            End If
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            oCommand.ExecuteNonQuery()
            If UseSQLLibrary Then
                sqlCommandText = "Update Last_Import_Info set Update_Date='" & GetDate(Date.Now) & "' where Item_Name='Update_Client_Time_DWG'"
            Else
                sqlCommandText = "Update Last_Import_Info set Update_Date=#" & Date.Now.ToString(dateFormat) & "# where Item_Name='Update_Client_Time_DWG'"
            End If
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            oCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Try
                sqlCommandText = "Create table Last_Import_Info(Item_Name char(25),Update_Date Date)"
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Insert into Last_Import_Info  (Item_Name, Update_Date) values('Server_Time','" & GetDate(updateDate) & "')"

                Else
                    sqlCommandText = "Insert into Last_Import_Info  (Item_Name, Update_Date) values('Server_Time',#" & updateDate.ToString(dateFormat) & "#)"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Insert into Last_Import_Info  (Item_Name, Update_Date) values('Update_Client_Time','" & GetDate(Date.Now) & "')"
                Else
                    sqlCommandText = "Insert into Last_Import_Info  (Item_Name, Update_Date) values('Update_Client_Time',#" & Date.Now.ToString(dateFormat) & "#)"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Insert into Last_Import_Info  (Item_Name, Update_Date) values('Server_Time_DWG','" & GetDate(updateDate) & "')"

                Else
                    sqlCommandText = "Insert into Last_Import_Info  (Item_Name, Update_Date) values('Server_Time_DWG',#" & updateDate.ToString(dateFormat) & "#)"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Insert into Last_Import_Info  (Item_Name, Update_Date) values('Update_Client_Time_DWG','" & GetDate(Date.Now) & "')"
                Else
                    sqlCommandText = "Insert into Last_Import_Info  (Item_Name, Update_Date) values('Update_Client_Time_DWG',#" & Date.Now.ToString(dateFormat) & "#)"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                Return True
            Catch ex1 As Exception
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Does the same as UpdateDateInLastUpdateInfo for the Server_Time_DWG and
    ''' Update_Client_Time_DWG rows. An outer Finally disposes the last command created on either
    ''' path.
    ''' </summary>
    Public Function UpdateDateInLastUpdateInfoForDWG(ByVal updateDate As Date) As Boolean
        Dim sqlCommandText As String
        Dim dateFormat As New DateTimeFormatInfo
        Dim oCommand As OleDbCommand = Nothing
        Try
            Try
                If UseSQLLibrary Then
                    sqlCommandText = "Update Last_Update_Info set Update_Date='" & GetDate(updateDate) & "' where Item_Name='Server_Time_DWG'"
                Else
                    sqlCommandText = "Update Last_Update_Info set Update_Date=#" & updateDate.ToString(dateFormat) & "# where Item_Name='Server_Time_DWG'"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                If UseSQLLibrary Then
                    sqlCommandText = "Update Last_Update_Info set Update_Date='" & GetDate(Date.Now) & "' where Item_Name='Update_Client_Time_DWG'"
                Else
                    sqlCommandText = "Update Last_Update_Info set Update_Date=#" & Date.Now.ToString(dateFormat) & "# where Item_Name='Update_Client_Time_DWG'"
                End If
                oCommand = New OleDbCommand(sqlCommandText, oConn)
                oCommand.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                Try
                    sqlCommandText = "Create table Last_Update_Info(Item_Name char(25),Update_Date Date)"
                    oCommand = New OleDbCommand(sqlCommandText, oConn)
                    oCommand.ExecuteNonQuery()
                    If UseSQLLibrary Then
                        sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Server_Time','" & GetDate(updateDate) & "')"

                    Else
                        sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Server_Time','" & updateDate.ToString(dateFormat) & "')"
                    End If
                    oCommand = New OleDbCommand(sqlCommandText, oConn)
                    oCommand.ExecuteNonQuery()
                    If UseSQLLibrary Then
                        sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Update_Client_Time','" & GetDate(Date.Now) & "')"
                    Else
                        sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Update_Client_Time',#" & Date.Now.ToString(dateFormat) & "#)"
                    End If
                    oCommand = New OleDbCommand(sqlCommandText, oConn)
                    oCommand.ExecuteNonQuery()
                    If UseSQLLibrary Then
                        sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Server_Time_DWG','" & GetDate(updateDate) & "')"

                    Else
                        sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Server_Time_DWG',#" & updateDate.ToString(dateFormat) & "#)"
                    End If
                    oCommand = New OleDbCommand(sqlCommandText, oConn)
                    oCommand.ExecuteNonQuery()
                    If UseSQLLibrary Then
                        sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Update_Client_Time_DWG','" & GetDate(Date.Now) & "')"
                    Else
                        sqlCommandText = "Insert into Last_Update_Info  (Item_Name, Update_Date) values('Update_Client_Time_DWG',#" & Date.Now.ToString(dateFormat) & "#)"
                    End If
                    oCommand = New OleDbCommand(sqlCommandText, oConn)
                    oCommand.ExecuteNonQuery()
                    Return True
                Catch ex1 As Exception
                End Try
            End Try
        Finally
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
            oCommand = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Direct children of a folder as a single NodeID column in SortOrder order, or Nothing on
    ''' error.
    ''' </summary>
    Private Function GetChildNodes(ByVal NodeID As Integer) As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select NodeID from MenuData where ParentID = " & NodeID & " order by SortOrder"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuData")
    End Function

    ''' <summary>
    ''' Root folders are the rows with ParentID 0.
    ''' </summary>
    Public Function GetParentNodes() As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select NodeID from MenuData where ParentID = 0"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuData")
    End Function

    Public Function FetchMenuData() As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select * from MenuData order by SortOrder"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuData")
    End Function

    Public Function GetMenuData() As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select NodeID, NodeName,ParentID,IsStackable from MenuData order by SortOrder"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuData")
    End Function
    ''' <summary>
    ''' Returns folders that directly hold at least one symbol of the given type. The join repeats a
    ''' folder once per matching symbol, which is why Distinct is needed. The ID is bound to the
    ''' single ? parameter.
    ''' </summary>
    Public Function GetMenuDataAsComponentType(ByVal ComponentTypeID As Object) As DataTable
        Dim sCMD As String
        sCMD = "Select Distinct M.NodeID, M.NodeName,M.ParentID,M.IsStackable from MenuData M,GN_PAGEDATA PD where M.NodeID=PD.NodeID and PD.ComponentTypeID ="
        sCMD += "? "
        Return FillUsingAdapterAndReturnDataTable(sCMD, "MenuData", ComponentTypeID)

    End Function
    ''' <summary>
    ''' Full folder list with SortOrder; GetCompleteManuDataWithComponentType looks up ancestors in
    ''' it.
    ''' </summary>
    Public Function GetMenuDataNodeIDANDNAME() As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select NodeID,NodeName,ParentID,SortOrder from MenuData"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuData")
    End Function
    Public Function GetComponentTypeIDsUsed(ByVal ApplicationID As Integer) As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "SELECT distinct ComponentTypeID FROM GN_PAGEDATA where ApplicationID = " & ApplicationID
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "ComponentTypeIDs")
    End Function
    Public Function GetComponentTypeIDsUsed() As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "SELECT distinct ComponentTypeID FROM GN_PAGEDATA "
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "ComponentTypeIDs")
    End Function
    ''' <summary>
    ''' Symbols of one folder by DisplayOrder. The column is ensured first, since ordering by a
    ''' missing column would fail the query.
    ''' </summary>
    Public Function GetPageData(ByVal NodeID As Integer) As DataTable
        If IsDisplayOrderChecked = False Then
            CheckDisplayOrder()
        End If
        Dim sqlCommandText As String = "SELECT DrawingName, Path,DisplayOrder FROM GN_PAGEDATA where NodeID=" & NodeID & " order by DisplayOrder"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageData")
    End Function
    ''' <summary>
    ''' Adds the type and application IDs to GetPageData's columns, with the same DisplayOrder
    ''' guard.
    ''' </summary>
    Public Function GetPageDataNew(ByVal NodeID As Integer) As DataTable
        If IsDisplayOrderChecked = False Then
            CheckDisplayOrder()
        End If
        Dim sqlCommandText As String = "SELECT DrawingName, Path,DisplayOrder,ComponentTypeID,ApplicationID FROM GN_PAGEDATA where NodeID=" & NodeID & " order by DisplayOrder"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageData")
    End Function
    ''' <summary>
    ''' Adds an integer DisplayOrder column to GN_PAGEDATA when a full read shows it missing. The
    ''' ALTER goes through the fill helper, which executes it and returns an empty table. The shared
    ''' flag is set even when the read failed, so the check is not retried in this process.
    ''' </summary>
    Private Sub CheckDisplayOrder()
        If IsDisplayOrderChecked = False Then
            Dim oTable As DataTable
            Dim sqlCommandText As String = "SELECT * FROM GN_PAGEDATA "
            oTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "Check")
            If oTable IsNot Nothing Then
                If oTable.Columns.Count > 0 Then
                    If oTable.Columns.Contains("DisplayOrder") = False Then
                        sqlCommandText = "ALTER TABLE GN_PAGEDATA ADD DisplayOrder integer"
                        oTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "CheckOrder")
                    End If
                End If
            End If
            IsDisplayOrderChecked = True
        End If
    End Sub
    Private Function GetCompletePageData(ByVal NodeID As Integer) As DataTable
        Dim sqlCommandText As String = "SELECT * FROM GN_PAGEDATA where NodeID=" & NodeID
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageData")
    End Function
    ''' <summary>
    ''' Sets DisplayOrder for the named symbol through the fill helper and returns True without
    ''' inspecting the outcome.
    ''' </summary>
    Public Function UpdateDisplayOrder(ByVal DispalyOrder As Integer, ByVal DrawingName As String) As Boolean
        Dim sqlCommandText As String = "Update GN_PAGEDATA set DisplayOrder = " & DispalyOrder & " where DrawingName= '" & EscapeSqlText(DrawingName) & "'"
        Dim oTable As DataTable
        oTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "Update")
        Return True
    End Function
    Public Function GetPageDataTable() As DataTable
        Dim sqlCommandText As String = "SELECT * FROM GN_PAGEDATA "
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageData")
    End Function
    ''' <summary>
    ''' Returns the symbol's Path, type and application IDs and IsStackable, or Nothing on error.
    ''' </summary>
    Public Function GetSymbolDetailsByDrawingName(ByVal oDrawingName As String) As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select Path,ComponentTypeID,ApplicationID, IsStackable FROM GN_PAGEDATA WHERE DrawingName ='" & EscapeSqlText(oDrawingName) & "'"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "SymbolDetails")
    End Function
    Public Function GetSymbolNodeID(ByVal oDrawingName As String) As Integer
        Dim sqlCommandText As String = "Select NodeID from GN_PAGEDATA Where DrawingName ='" & EscapeSqlText(oDrawingName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function
    Public Function GetSymbolNodeDetails(ByVal NodeID As Integer) As DataTable
        Dim sqlCommandText As String = "Select * from MenuData Where NodeID =" & NodeID
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "NodeDetails")
    End Function
    ''' <summary>
    ''' Returns all columns of the folder's symbols by DisplayOrder. DeleteFolderAndSymbol reads
    ''' DrawingName and Path from it.
    ''' </summary>
    Public Function GetSymbolListForNodeID(ByVal NodeID As Integer) As DataTable
        CheckDisplayOrder()
        Dim sqlCommandText As String = "SELECT * FROM GN_PAGEDATA where NodeID=" & NodeID & " order by DisplayOrder"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "SymbolName")
    End Function
    ''' <summary>
    ''' Array form, with no ordering: {4, 9} gives NodeID IN (4,9). An empty array never closes the
    ''' parenthesis, so the query fails and Nothing is returned.
    ''' </summary>
    Public Function GetSymbolListForNodeID(ByVal NodeID() As Integer) As DataTable
        Dim sqlCommandText As String = "SELECT * FROM GN_PAGEDATA where NodeID IN ("

        For i As Integer = 0 To NodeID.Length - 1
            sqlCommandText = sqlCommandText & NodeID(i)
            If i <> NodeID.Length - 1 Then
                sqlCommandText = sqlCommandText + ","
            Else
                sqlCommandText = sqlCommandText + ")"
            End If
        Next
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "SymbolName")
    End Function
    Private Function GetUserModifiedSymbols() As DataTable
        ' IS NULL is needed because ModifiedBy <> 'VEST' is unknown, not true, for a NULL, so such
        ' rows would otherwise drop out.
        Dim sqlCommandText As String = "SELECT * FROM GN_PAGEDATA where ModifiedBy <> 'VEST' or ModifiedBy IS NULL"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageData")
    End Function
    Private Function GetVESTModifiedSymbols() As DataTable
        Dim sqlCommandText As String = "SELECT * FROM GN_PAGEDATA where ModifiedBy = 'VEST'"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageData")
    End Function
    Public Function GetSymbolListForNodeID(ByVal NodeID As Integer, ByVal UserModified As Boolean) As DataTable
        CheckDisplayOrder()
        Dim sqlCommandText As String
        If UserModified Then
            ' Rows with a NULL ModifiedBy are returned on this branch, as in
            ' GetUserModifiedSymbols.
            sqlCommandText = "SELECT * FROM GN_PAGEDATA where NodeID=" & NodeID & " and (ModifiedBy <> 'VEST' or ModifiedBy IS NULL)  order by DisplayOrder"
        Else
            sqlCommandText = "SELECT * FROM GN_PAGEDATA where NodeID=" & NodeID & " order by DisplayOrder"
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "SymbolName")
    End Function
    Public Function GetSymbolListForNodeIDAndCompID(ByVal NodeID As Integer, ByVal ComponentID As Integer) As DataTable
        CheckDisplayOrder()
        Dim sqlCommandText As String
        sqlCommandText = "SELECT * FROM GN_PAGEDATA where NodeID=" & NodeID & " and ComponentTypeID=" & ComponentID & " order by DisplayOrder"

        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "SymbolName")
    End Function
    ''' <summary>
    ''' Empty body, so the row counts the fill helpers pass in are dropped; the Integer argument is
    ''' converted to String at each call.
    ''' </summary>
    Public Shared Sub Log(ByVal str As String)
    End Sub
    ''' <summary>
    ''' Runs the text through an OleDbDataAdapter on oConn and returns the filled table named
    ''' TableName. An OleDbException returns Nothing silently; any other error shows a message box
    ''' first. Statements without rows, such as ALTER or UPDATE, also run here and give an empty
    ''' table, which CheckDisplayOrder and UpdateDisplayOrder use. Callers must test for Nothing.
    ''' </summary>
    Private Function FillUsingAdapterAndReturnDataTable(ByVal sqlselectCommand As String, ByVal TableName As String) As DataTable
        Dim oTable As New DataTable(TableName)
        Try
            Using oDataAdapter As New OleDbDataAdapter(sqlselectCommand, oConn)
                oDataAdapter.Fill(oTable)
                Log(oTable.Rows.Count)
            End Using
            Return oTable
        Catch ex As OleDbException
            Return Nothing
        Catch oex As AccessViolationException
            MsgBox(oex.Message)
            Return Nothing
        Catch e As Exception
            MsgBox(e.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Parameterized form. Each value binds in order to one ? placeholder, since OleDb ignores
    ''' parameter names, so the values must match the placeholders in count and order. Two-argument
    ''' calls resolve to the plain overload above. An Object array passed whole supplies one
    ''' parameter per element.
    ''' </summary>
    Private Function FillUsingAdapterAndReturnDataTable(ByVal sqlselectCommand As String, ByVal TableName As String, ByVal ParamArray parameterValues() As Object) As DataTable
        Dim oTable As New DataTable(TableName)
        Try
            Using oCommand As New OleDbCommand(sqlselectCommand, oConn)
                For Each value As Object In parameterValues
                    oCommand.Parameters.AddWithValue("?", value)
                Next
                Using oDataAdapter As New OleDbDataAdapter(oCommand)
                    oDataAdapter.Fill(oTable)
                    Log(oTable.Rows.Count)
                End Using
            End Using
            Return oTable
        Catch ex As OleDbException
            Return Nothing
        Catch oex As AccessViolationException
            MsgBox(oex.Message)
            Return Nothing
        Catch e As Exception
            MsgBox(e.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens oConn if closed, runs one statement in its own transaction and commits. True means the
    ''' statement ran, not that it matched a row. An OleDbException rolls back and shows the
    ''' provider message. Any other error rolls back without a message. Both return False.
    ''' </summary>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal ParamArray parameterValues() As Object) As Boolean
        Dim oCommand As OleDbCommand = Nothing
        Dim Tran As OleDbTransaction = Nothing
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            Tran = oConn.BeginTransaction
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            ' OleDb refuses to run a command on a connection with a pending local transaction
            ' unless the command carries it, so this must be set before ExecuteNonQuery.
            oCommand.Transaction = Tran
            For Each value As Object In parameterValues
                oCommand.Parameters.AddWithValue("?", value)
            Next
            oCommand.ExecuteNonQuery()
            Tran.Commit()
            Return True
        Catch ex As OleDbException
            If Tran IsNot Nothing Then
                Tran.Rollback()
            End If
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
            Return False
        Catch e As Exception
            If Tran IsNot Nothing Then
                Tran.Rollback()
            End If
            Return False
        Finally
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
            ' The transaction is disposed after commit or rollback, leaving the connection ready
            ' for the next statement.
            If Tran IsNot Nothing Then
                Tran.Dispose()
            End If
            oCommand = Nothing
            Tran = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same flow without parameters; one-argument calls resolve here rather than to the ParamArray
    ''' overload.
    ''' </summary>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String) As Boolean
        Dim oCommand As OleDbCommand = Nothing
        Dim Tran As OleDbTransaction = Nothing
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            Tran = oConn.BeginTransaction
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            oCommand.Transaction = Tran
            oCommand.ExecuteNonQuery()
            Tran.Commit()
            Return True
        Catch ex As OleDbException
            If Tran IsNot Nothing Then
                Tran.Rollback()
            End If
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
            Return False
        Catch e As Exception
            If Tran IsNot Nothing Then
                Tran.Rollback()
            End If
            Return False
        Finally
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
            If Tran IsNot Nothing Then
                Tran.Dispose()
            End If
            oCommand = Nothing
            Tran = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement inside a transaction the caller owns and leaves commit or rollback to the
    ''' caller. Only OleDbException becomes False; other exceptions propagate.
    ''' </summary>
    Private Function CommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal oledbtrans As OleDbTransaction) As Boolean
        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            oCommand.Transaction = oledbtrans

            oCommand.ExecuteNonQuery()
            Return True
        Catch ex As OleDbException
            Return False
        Finally
            If oCommand IsNot Nothing Then
                oCommand.Dispose()
            End If
            oCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renumbers the siblings after SortOderIndex to SortOderIndex+2, +3 and so on, in their
    ''' current order, which leaves SortOderIndex+1 free. With index 5 and siblings at 6, 7 and 9,
    ''' they become 7, 8 and 9. Each update is its own transaction. Rows is read without a Nothing
    ''' test, so the query must succeed.
    ''' </summary>
    Public Sub MakeSpaceForMenuBelow(ByVal SortOderIndex As Integer, ByVal ParentID As Integer)
        Dim sqlCommandText As String = "Select * from MenuData where SortOrder > " & SortOderIndex & " AND ParentID = " & ParentID & " order by SortOrder"
        Dim oTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuData")
        If oTable.Rows.Count > 0 Then
            For i As Integer = 0 To oTable.Rows.Count - 1
                UpdateMenuSortOrder(oTable.Rows(i).Item("NodeID"), SortOderIndex + i + 2)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Inserts a folder with a fresh GUID as FolderID and no explicit SortOrder, running
    ''' ChangeFolderIDDataType first as the other overload does. Insert success decides the result;
    ''' the sort update after it is not checked.
    ''' </summary>
    Public Function AddMenuItem(ByVal ParentNodeID As Integer, ByVal NodeName As String) As Boolean
        ChangeFolderIDDataType()

        ' Guid.ToString gives the lowercase hyphenated form, the same text
        ' getNodeIdFromMenuDataLocalByFolderID searches with.
        Dim gid As String = Guid.NewGuid().ToString()

        Dim sqlCommandText As String
        If UseSQLLibrary Then
            sqlCommandText = "Insert into MenuData (NodeName, ParentID, FolderID) values(N" & AddQuotes(NodeName) & ", " & ParentNodeID & ", " & AddQuotes(gid) & " )"
        Else
            sqlCommandText = "Insert into MenuData (NodeName, ParentID, FolderID) values(" & AddQuotes(NodeName) & ", " & ParentNodeID & ", " & AddQuotes(gid) & " )"
        End If
        If TransactedCommandExicuteNonQuery(sqlCommandText) Then
            ' The new row is found again by parent and name, and its NodeID is written as its
            ' SortOrder: a folder that gets NodeID 42 gets SortOrder 42. GetMenuItemID returns the
            ' first match, so sibling names are expected to be unique, which IsMenuItemExist
            ' checks.
            Dim sortIndex As Integer = GetMenuItemID(ParentNodeID, NodeName)
            UpdateMenuSortOrder(sortIndex, sortIndex)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Resolves application and type names to IDs as AddNewSymbolData does, then rewrites those
    ''' IDs, IsStackable and DateModified for the symbol. This ComponentData gets an empty data
    ''' folder rather than mvrDataFolder.
    ''' </summary>
    Public Function UpdateSymbolPropery(ByVal SymbolName As String, ByVal ComponentType As String, ByVal Application As String, ByVal IsStackable As Boolean) As Boolean
        Dim ComponentTypeId As Integer
        Dim ApplicationId As Integer
        Dim oComponentData As New ComponentData("", mvrHyDrawUtility, 0)
        ApplicationId = mvarHyDrawGenData.GetApplicationID(Application)
        ComponentTypeId = oComponentData.GetCompTypeIDFromCompType(ComponentType, ApplicationId)
        oComponentData.Dispose()
        oComponentData = Nothing
        Dim sqlCommandText As String
        sqlCommandText = "UPDATE GN_PAGEDATA SET "
        sqlCommandText = sqlCommandText & " ComponentTypeID=" & ComponentTypeId
        sqlCommandText = sqlCommandText & ", ApplicationID=" & ApplicationId
        sqlCommandText = sqlCommandText & ", IsStackable=" & GetBooleanValue(IsStackable)
        sqlCommandText = sqlCommandText & ", DateModified='" & GetDate(Date.Now) & "'"
        sqlCommandText = sqlCommandText & " WHERE DrawingName =" & AddQuotes(SymbolName)
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Sets one symbol's ComponentTypeID and stamps DateModified with the current time;
    ''' ChangeSymbolComponentType calls it per row.
    ''' </summary>
    Public Function UpdateSymbolComponentType(ByVal SymbolName As String, ByVal ComponentTypeID As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "UPDATE GN_PAGEDATA SET "
        sqlCommandText = sqlCommandText & " ComponentTypeID=" & ComponentTypeID
        sqlCommandText = sqlCommandText & ", DateModified='" & GetDate(Date.Now) & "'"
        sqlCommandText = sqlCommandText & " WHERE DrawingName =" & AddQuotes(SymbolName)
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Moves a symbol to another folder. Node is written as quoted text into NodeID, and the
    ''' database converts it.
    ''' </summary>
    Public Function UpdateSymbolFolder(ByVal SymbolName As String, ByVal Node As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "UPDATE GN_PAGEDATA SET "
        sqlCommandText = sqlCommandText & " NodeID='" & EscapeSqlText(Node) & "'"
        sqlCommandText = sqlCommandText & " WHERE DrawingName =" & AddQuotes(SymbolName)
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Renames a folder; the SQL Server branch uses the same N prefix as AddMenuItem.
    ''' </summary>
    Public Function EditMenuItem(ByVal NodeID As Integer, ByVal NodeName As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "UPDATE MenuData SET "
        If UseSQLLibrary Then
            sqlCommandText = sqlCommandText & " NodeName=N" & AddQuotes(NodeName)
        Else
            sqlCommandText = sqlCommandText & " NodeName=" & AddQuotes(NodeName)
        End If

        sqlCommandText = sqlCommandText & " WHERE NodeID =" & NodeID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Removes empty folders bottom-up. Each child subtree is handled first. Children are then read
    ''' again, because a child that holds symbols, or has such a descendant, survives. A folder is
    ''' deleted only when no children remain and no symbol points to it. Root R with child A holding
    ''' a symbol and empty child B: B goes, A stays, so R stays.
    ''' </summary>
    Public Sub DeleteNodeRecursively(ByVal NodeID As Integer)
        Dim oTable As DataTable = GetChildNodes(NodeID)
        If oTable.Rows.Count > 0 Then
            ' oRow(0) is NodeID, the only column GetChildNodes selects.
            For Each oRow As DataRow In oTable.Rows
                DeleteNodeRecursively(oRow(0))
            Next
            oTable = GetChildNodes(NodeID)
            If oTable.Rows.Count = 0 Then
                If Not isNodeLinkedSymbol(NodeID) Then
                    DeleteMenuItem(NodeID)
                End If
            End If
        Else
            If Not isNodeLinkedSymbol(NodeID) Then
                DeleteMenuItem(NodeID)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Runs the empty-folder cleanup from each root folder.
    ''' </summary>
    Public Function DeleteUnusedMenuItem() As Boolean
        Dim oTable As DataTable = GetParentNodes()
        For Each oRow As DataRow In oTable.Rows
            DeleteNodeRecursively(oRow(0))
        Next
    End Function
    ''' <summary>
    ''' Deletes the single MenuData row; its child folders and its symbols are left as they are.
    ''' </summary>
    Public Function DeleteMenuItem(ByVal NodeID As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "DELETE FROM MenuData "
        sqlCommandText = sqlCommandText & " WHERE NodeID =" & NodeID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Deletes every symbol row in this folder; subfolders are not visited.
    ''' </summary>
    Public Function DeleteSymbolNames(ByVal NodeID As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "DELETE FROM GN_PAGEDATA "
        sqlCommandText = sqlCommandText & " WHERE NodeID =" & NodeID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Deletes every symbol whose DrawingName is not in the first column of SymbolsToRetain: rows A
    ''' and B give NOT IN( 'A','B'). Rows(0) is read without a count check, so the table needs at
    ''' least one row.
    ''' </summary>
    Public Function DeleteSymbolNamesExcept(ByVal SymbolsToRetain As DataTable) As Boolean
        Dim RetainList As String
        RetainList = "'" & EscapeSqlText(SymbolsToRetain.Rows(0)(0).ToString()) & "'"
        For i As Integer = 1 To SymbolsToRetain.Rows.Count - 1
            RetainList = RetainList & ",'" & EscapeSqlText(SymbolsToRetain.Rows(i)(0).ToString()) & "'"
        Next
        Dim sqlCommandText As String
        sqlCommandText = "DELETE FROM GN_PAGEDATA "
        sqlCommandText = sqlCommandText & " WHERE DrawingName NOT IN( " & RetainList & ")"
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    Public Function DeleteSymbolDrawingName(ByVal strDrawingName As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Delete FROM GN_PAGEDATA WHERE DrawingName =" & AddQuotes(strDrawingName)
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Turns a comma-separated NodeID list into the distinct symbol names in those folders, each as
    ''' AddQuotes returns it, joined by a comma and a space. With 3, 7 the parts are trimmed to 3
    ''' and 7 and bound to IN (?,?). No matching row leaves DrawingIDStr empty and returns True. A
    ''' reader failure returns False and leaves it unchanged.
    ''' </summary>
    Public Function GetDrawingNameCondStr(ByVal NodeIDStr As String, ByRef DrawingIDStr As String) As Boolean
        Dim oDataReader As OleDb.OleDbDataReader
        Dim sqlCommandText As String
        Try
            Dim NodeIDs() As String = NodeIDStr.Split(","c)
            ' The upper bound NodeIDs.Length - 1 gives exactly one placeholder per ID.
            Dim Placeholders(NodeIDs.Length - 1) As String
            For i As Integer = 0 To NodeIDs.Length - 1
                NodeIDs(i) = NodeIDs(i).Trim()
                Placeholders(i) = "?"
            Next
            sqlCommandText = "Select Distinct DrawingName FROM GN_PAGEDATA "
            sqlCommandText = sqlCommandText & " WHERE NodeID IN (" & String.Join(",", Placeholders) & ")"
            ' The String array is passed as the ParamArray itself, so each ID becomes its own
            ' parameter.
            oDataReader = GetDataReader(sqlCommandText, NodeIDs)
            If oDataReader Is Nothing Then Return False
            DrawingIDStr = ""
            Do While oDataReader.Read()
                If DrawingIDStr = "" Then
                    DrawingIDStr = AddQuotes(oDataReader.Item("DrawingName"))
                Else
                    DrawingIDStr = DrawingIDStr + ", " & AddQuotes(oDataReader.Item("DrawingName"))
                End If
            Loop
            oDataReader.Close()
            oDataReader = Nothing
            Return True
        Catch ex As OleDbException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns an open reader on oConn, or Nothing on error. The caller closes it, as
    ''' GetDataLibraryByDatabaseV1 and GetDrawingNameCondStr do.
    ''' </summary>
    Private Function GetDataReader(ByVal sqlCommandText As String) As OleDb.OleDbDataReader
        Dim oCommand As OleDbCommand
        Try
            oCommand = New OleDb.OleDbCommand(sqlCommandText, oConn)
            Dim oDataReader As OleDb.OleDbDataReader = oCommand.ExecuteReader
            Return oDataReader
        Catch ex As Exception
            Return Nothing
        Finally
            oCommand = Nothing
        End Try
    End Function
    Private Function GetDataReader(ByVal sqlCommandText As String, ByVal ParamArray parameterValues() As Object) As OleDb.OleDbDataReader
        Dim oCommand As OleDbCommand
        Try
            oCommand = New OleDb.OleDbCommand(sqlCommandText, oConn)
            For Each value As Object In parameterValues
                oCommand.Parameters.AddWithValue("?", value)
            Next
            Dim oDataReader As OleDb.OleDbDataReader = oCommand.ExecuteReader
            Return oDataReader
        Catch ex As Exception
            Return Nothing
        Finally
            oCommand = Nothing
        End Try
    End Function
    ''' <summary>
    ''' SortOrder of one folder. A missing row, a NULL or a failed query gives 0, which
    ''' ChangeNodeOrder treats as unset.
    ''' </summary>
    Public Function GetMenuSortOrder(ByVal NodeID As Integer) As Integer
        Dim sqlCommandText As String = "Select SortOrder from MenuData Where NodeID = " & NodeID
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function
    ''' <summary>
    ''' True when a sibling under ParentNodeID, other than NodeID itself, already has the name,
    ''' which fits a rename check. Errors count as 0 and read as False.
    ''' </summary>
    Public Function IsMenuItemExist(ByVal ParentNodeID As Integer, ByVal NodeID As Integer, ByVal NodeName As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Select Count(*) FROM MenuData "
        sqlCommandText = sqlCommandText & " WHERE "
        sqlCommandText = sqlCommandText & " NodeID <> " & NodeID
        If UseSQLLibrary Then
            sqlCommandText = sqlCommandText & " AND NodeName= N" & AddQuotes(NodeName)
        Else
            sqlCommandText = sqlCommandText & " AND NodeName= " & AddQuotes(NodeName)
        End If
        sqlCommandText = sqlCommandText & " AND ParentID= " & ParentNodeID
        Dim count As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If count = 0 Then Return False Else Return True
    End Function
    ''' <summary>
    ''' Convert.ToInt32 turns Nothing into 0. A DBNull or a non-numeric value throws and also ends
    ''' as 0. So a missing row, a NULL and a failed query all give 0.
    ''' </summary>
    Private Function GetIntegerValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Integer
        Dim oRetValue As Object = GetValueUsingCommandExecuteScalar(sqlCommandText)
        Try
            Return Convert.ToInt32(oRetValue)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Nothing becomes an empty string, and a DBNull also gives an empty string through ToString.
    ''' </summary>
    Private Function GetStringValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As String
        Dim oRetValue As Object = GetValueUsingCommandExecuteScalar(sqlCommandText)
        If oRetValue Is Nothing Then
            Return String.Empty
        Else
            Return oRetValue.ToString
        End If
    End Function
    ''' <summary>
    ''' Nothing converts to False; a DBNull or an unconvertible value throws and also ends as False.
    ''' </summary>
    Private Function GetBooleanValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Boolean
        Dim oRetValue As Object = GetValueUsingCommandExecuteScalar(sqlCommandText)
        Try
            Return Convert.ToBoolean(oRetValue)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The one ExecuteScalar path behind the typed helpers: first column of the first row, or
    ''' Nothing when there is no row or the command fails.
    ''' </summary>
    Private Function GetValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Object
        Dim oCommand As OleDbCommand

        Try
            oCommand = New OleDbCommand(sqlCommandText, oConn)
            Return oCommand.ExecuteScalar
        Catch ex As Exception
            Return Nothing
        Finally
            oCommand = Nothing
        End Try
    End Function
    Public Function IsSymbolExist(ByVal SymbolName As String) As Boolean
        Dim oRetValue As Integer
        oRetValue = GetCountByDrawingName(SymbolName)

        If oRetValue = 0 Then Return False Else Return True
    End Function
    ''' <summary>
    ''' Add-time duplicate check: any folder under ParentNodeID with exactly this name counts.
    ''' </summary>
    Public Function IsMenuItemExist(ByVal ParentNodeID As Integer, ByVal NodeName As String) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "Select Count(*)FROM MenuData  "
        sqlCommandText = sqlCommandText & " WHERE "
        If UseSQLLibrary Then
            sqlCommandText = sqlCommandText & " NodeName= N" & AddQuotes(NodeName)
        Else
            sqlCommandText = sqlCommandText & " NodeName= " & AddQuotes(NodeName)
        End If
        sqlCommandText = sqlCommandText & " AND ParentID= " & ParentNodeID
        Dim count As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If count = 0 Then Return False Else Return True
    End Function
    ''' <summary>
    ''' Returns the NodeID of the first folder with this name under ParentNodeID, or 0 when none.
    ''' </summary>
    Public Function GetMenuItemID(ByVal ParentNodeID As Integer, ByVal NodeName As String) As Integer
        Dim sqlCommandText As String
        sqlCommandText = "Select NodeID FROM MenuData "
        sqlCommandText = sqlCommandText & " WHERE "
        If UseSQLLibrary Then
            sqlCommandText = sqlCommandText & " NodeName= N" & AddQuotes(NodeName)
        Else
            sqlCommandText = sqlCommandText & " NodeName= " & AddQuotes(NodeName)
        End If
        sqlCommandText = sqlCommandText & " AND ParentID= " & ParentNodeID
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)

    End Function
    ''' <summary>
    ''' Reads Library from the first LibraryName row. True comes back whenever the reader opened,
    ''' even with no row, and then strDataLibrary keeps its incoming value. A NULL Library fails the
    ''' conversion and sets it to an empty string.
    ''' </summary>
    Public Function GetDataLibraryByDatabaseV1(ByRef strDataLibrary As String) As Boolean
        Dim oDataReader As OleDb.OleDbDataReader
        Dim sqlCommandText As String
        Try
            sqlCommandText = "Select Library FROM LibraryName"
            oDataReader = GetDataReader(sqlCommandText)
            If oDataReader Is Nothing Then Return False
            If oDataReader.Read Then
                Try
                    strDataLibrary = oDataReader.Item("Library")
                Catch ex As Exception
                    strDataLibrary = ""
                End Try
            End If
            oDataReader.Close()
            oDataReader = Nothing
            Return True
        Catch ex As OleDbException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the folder row, and only if that succeeded, each symbol row still pointing at it and
    ''' that symbol's files. Files sit under SymbolLibraryPath\Path in subfolders named Path plus
    ''' vss, dwg or gif: D:\Lib, Valves and V1 give D:\Lib\Valves\Valvesvss\V1.vss,
    ''' ...\Valvesdwg\V1.dwg and ...\Valvesgif\V1.gif. File errors are ignored per symbol.
    ''' </summary>
    Public Sub DeleteFolderAndSymbol(ByVal FolderID As Integer, ByVal SymbolLibraryPath As String)
        Dim strTempPath As String
        If DeleteMenuItem(FolderID) Then
            Dim oTable As DataTable = GetSymbolListForNodeID(FolderID)
            If oTable IsNot Nothing Then
                strTempPath = String.Empty
                For i As Integer = 0 To oTable.Rows.Count - 1
                    Dim DrawingName As String = oTable.Rows(i)("DrawingName").ToString
                    DeleteSymbolDrawingName(DrawingName)
                    strTempPath = oTable.Rows(i)("Path").ToString
                    Try
                        If System.IO.File.Exists(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "vss\" & DrawingName & ".vss") Then
                            System.IO.File.Delete(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "vss\" & DrawingName & ".vss")
                        End If
                        If System.IO.File.Exists(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "dwg\" & DrawingName & ".dwg") Then
                            System.IO.File.Delete(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "dwg\" & DrawingName & ".dwg")
                        End If
                        ' File.Delete does nothing when the file is absent and throws only when
                        ' its folder is missing, which the Catch absorbs; the gif needs no
                        ' existence test.
                        System.IO.File.Delete(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "gif\" & DrawingName & ".gif")
                    Catch ex As Exception
                    End Try
                Next
                ' Only the Path of the last symbol is looked at here. Its whole folder tree is
                ' removed once its vss subfolder holds no files.
                If strTempPath <> String.Empty Then
                    If System.IO.Directory.Exists(SymbolLibraryPath & "\" & strTempPath) Then
                        If System.IO.Directory.Exists(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "vss") Then
                            If System.IO.Directory.GetFiles(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "vss").GetLength(0) = 0 Then
                                System.IO.Directory.Delete(SymbolLibraryPath & "\" & strTempPath, True)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as the two-argument overload, except that when mvarHyDrawGenData reports SymbolLibrary
    ''' as a child library, only the database rows are removed and files and folders stay.
    ''' </summary>
    Public Sub DeleteFolderAndSymbol(ByVal FolderID As Integer, ByVal SymbolLibraryPath As String, ByVal SymbolLibrary As String)
        Dim strTempPath As String

        If DeleteMenuItem(FolderID) Then
            Dim isChildLibrary As Boolean
            isChildLibrary = mvarHyDrawGenData.IsChildLibrary(SymbolLibrary)

            Dim oTable As DataTable = GetSymbolListForNodeID(FolderID)
            If oTable IsNot Nothing Then
                strTempPath = String.Empty
                For i As Integer = 0 To oTable.Rows.Count - 1
                    Dim DrawingName As String = oTable.Rows(i)("DrawingName").ToString
                    DeleteSymbolDrawingName(DrawingName)
                    strTempPath = oTable.Rows(i)("Path").ToString

                    If isChildLibrary = False Then
                        Try
                            If System.IO.File.Exists(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "vss\" & DrawingName & ".vss") Then
                                System.IO.File.Delete(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "vss\" & DrawingName & ".vss")
                            End If
                            If System.IO.File.Exists(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "dwg\" & DrawingName & ".dwg") Then
                                System.IO.File.Delete(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "dwg\" & DrawingName & ".dwg")
                            End If
                            System.IO.File.Delete(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "gif\" & DrawingName & ".gif")
                        Catch ex As Exception
                        End Try
                    End If
                Next
                If isChildLibrary = False Then
                    If strTempPath <> String.Empty Then
                        If System.IO.Directory.Exists(SymbolLibraryPath & "\" & strTempPath) Then
                            If System.IO.Directory.Exists(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "vss") Then
                                If System.IO.Directory.GetFiles(SymbolLibraryPath & "\" & strTempPath & "\" & strTempPath & "vss").GetLength(0) = 0 Then
                                    System.IO.Directory.Delete(SymbolLibraryPath & "\" & strTempPath, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies a component type name to every symbol in the folder, then recursively in each
    ''' subfolder, parent before children. A blank name changes nothing.
    ''' </summary>
    Public Sub ChangeComponentType(ByVal NodeID As Integer, ByVal NewComponentType As String)
        Dim oTable As DataTable
        If NewComponentType.Trim = String.Empty Then Exit Sub
        ChangeSymbolComponentType(NodeID, NewComponentType)
        oTable = GetChildNodes(NodeID)
        If oTable IsNot Nothing Then
            If oTable.Rows.Count > 0 Then
                For i As Integer = 0 To oTable.Rows.Count - 1
                    Dim thisNodeID As Integer = oTable.Rows(i).Item("NodeID")
                    ChangeComponentType(thisNodeID, NewComponentType)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' The type ID is looked up per row with that row's ApplicationID, since the lookup takes the
    ''' application as input. Each row is then updated in its own transaction.
    ''' </summary>
    Private Sub ChangeSymbolComponentType(ByVal NodeID As Integer, ByVal NewComponentType As String)
        Dim oTable As DataTable
        Dim DrawingName As String
        Dim ComponentTypeID As Integer

        oTable = GetCompletePageData(NodeID)
        If oTable IsNot Nothing Then
            If oTable.Rows.Count > 0 Then
                Dim oComponentData As New ComponentData("", Nothing, 0)
                For i As Integer = 0 To oTable.Rows.Count - 1
                    DrawingName = oTable.Rows(i).Item("DrawingName")
                    ComponentTypeID = oComponentData.GetCompTypeIDFromCompType(NewComponentType, oTable.Rows(i).Item("ApplicationID"))
                    UpdateSymbolComponentType(DrawingName, ComponentTypeID)
                Next
                oComponentData.Dispose()
                oComponentData = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the symbol's Path, or an empty string when the row is absent, the value is NULL or
    ''' the query fails.
    ''' </summary>
    Public Function GetPath(ByVal drawingName As String) As String
        Dim sqlCommandText As String
        sqlCommandText = "Select Path FROM GN_PAGEDATA WHERE DrawingName ='" & EscapeSqlText(drawingName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlCommandText)
    End Function
    ''' <summary>
    ''' Migrates an older GN_PageData layout. It drops MenuItems, ComponentName and Description, and
    ''' adds long ComponentTypeID and ApplicationID columns. It fills them from each row's
    ''' SymbolType and ComponentType text, then drops those two text columns. Those drops must come
    ''' after the loop, which still reads them. Each ALTER is its own transaction; a failure shows a
    ''' message and the rest continues. The result is True in every case.
    ''' </summary>
    Public Function UpdateDataBase() As Boolean
        Dim sCaption As String = oResManager.GetString("UpdateDatabase")
        Dim sqlCommandText As String = String.Empty
        sqlCommandText = "ALTER table GN_PageData drop MenuItems "
        If TransactedCommandExicuteNonQuery(sqlCommandText) = False Then
        End If

        sqlCommandText = "ALTER table GN_PageData drop ComponentName "
        If TransactedCommandExicuteNonQuery(sqlCommandText) = False Then
            MsgBox(oResManager.GetString("FailedToDeleteComponentnameColumn"), MsgBoxStyle.OkOnly, sCaption)
        End If

        sqlCommandText = "ALTER table GN_PageData drop Description "
        If TransactedCommandExicuteNonQuery(sqlCommandText) = False Then
            MsgBox(oResManager.GetString("FailedToDeleteDescriptionColumn"), MsgBoxStyle.OkOnly, sCaption)
        End If

        sqlCommandText = "ALTER table GN_PageData ADD ComponentTypeID " & GetDataType("long") & " "
        If TransactedCommandExicuteNonQuery(sqlCommandText) = False Then
            MsgBox(oResManager.GetString("FailedToAddComponenttypeidColumn"), MsgBoxStyle.OkOnly, sCaption)
        End If

        sqlCommandText = "ALTER table GN_PageData ADD ApplicationID " & GetDataType("long") & " "
        If TransactedCommandExicuteNonQuery(sqlCommandText) = False Then
            MsgBox(oResManager.GetString("FailedToDeleteComponentnameColumn"), MsgBoxStyle.OkOnly, sCaption)
        End If
        Dim oPageData As DataTable
        oPageData = GetPageDataTable()
        If oPageData IsNot Nothing Then
            If oPageData.Rows.Count > 0 Then
                ' Fresh HyDrawGenData and ComponentData objects with empty folders do the lookups,
                ' so this does not rely on mvarHyDrawGenData.
                Dim oHyDrawGenData As New HyDrawGenData("", Nothing, 0)
                Dim oComponentData As New ComponentData("", Nothing, 0)
                Dim ApplicationID As Integer
                For i As Integer = 0 To oPageData.Rows.Count - 1
                    ApplicationID = oHyDrawGenData.GetApplicationID(oPageData.Rows(i).Item("SymbolType").ToString)
                    ' An application name the lookup does not know gives 0, which is mapped to 1
                    ' so that every row gets a non-zero ApplicationID.
                    If ApplicationID = 0 Then
                        ApplicationID = 1
                    End If
                    UpdateOldComTypeAndSymbolType(oPageData.Rows(i).Item("DrawingName"), oComponentData.GetCompTypeIDFromCompType(oPageData.Rows(i).Item("ComponentType"), ApplicationID), ApplicationID)
                Next
                oHyDrawGenData.Dispose()
                oHyDrawGenData = Nothing
                oComponentData.Dispose()
                oComponentData = Nothing

            End If
        End If
        sqlCommandText = "ALTER table GN_PageData drop ComponentType "
        If TransactedCommandExicuteNonQuery(sqlCommandText) = False Then
            MsgBox(oResManager.GetString("FailedToDeleteComponenttypeColumn"), MsgBoxStyle.OkOnly, sCaption)
        End If

        sqlCommandText = "ALTER table GN_PageData drop SymbolType "
        If TransactedCommandExicuteNonQuery(sqlCommandText) = False Then
            MsgBox(oResManager.GetString("FailedToDeleteSymboltypeColumn"), MsgBoxStyle.OkOnly, sCaption)
        End If
        Return True
    End Function
    Private Sub UpdateOldComTypeAndSymbolType(ByVal SymbolName As String, ByVal ComponentTypeID As Integer, ByVal ApplicationID As Integer)
        Dim sqlCommandText As String
        sqlCommandText = "UPDATE GN_PAGEDATA SET "
        sqlCommandText = sqlCommandText & " ComponentTypeID=" & ComponentTypeID
        sqlCommandText = sqlCommandText & ", ApplicationID=" & ApplicationID
        sqlCommandText = sqlCommandText & " WHERE DrawingName =" & AddQuotes(SymbolName)
        TransactedCommandExicuteNonQuery(sqlCommandText)
    End Sub
    ''' <summary>
    ''' Renumbers folders from the Node column, using a snapshot read before any change. For each
    ''' row, NodeID becomes Node, children get the new value as ParentID, and the folder's symbols
    ''' move with it. A row with NodeID 5 and Node 12 has 5 replaced by 12 in all three places. Each
    ''' update is its own transaction, and results are not checked.
    ''' </summary>
    Public Sub UpdateNodeId()
        Dim sqlCommandText As String
        sqlCommandText = "Select * from MenuData"

        Dim oTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuData")
        If oTable Is Nothing Then Exit Sub
        If oTable.Rows.Count = 0 Then Exit Sub
        Dim Node As Integer
        Dim NodeID As Integer
        For i As Integer = 0 To oTable.Rows.Count - 1
            Node = oTable.Rows(i)("Node")
            NodeID = oTable.Rows(i)("NodeID")
            sqlCommandText = "UPDATE MenuData SET NodeID = " & Node & " Where NodeID = " & NodeID
            TransactedCommandExicuteNonQuery(sqlCommandText)

            sqlCommandText = "UPDATE MenuData SET ParentID = " & Node & " Where ParentID = " & NodeID
            TransactedCommandExicuteNonQuery(sqlCommandText)

            sqlCommandText = "UPDATE GN_PAGEDATA SET NodeID = " & Node & " Where NodeID = " & NodeID
            TransactedCommandExicuteNonQuery(sqlCommandText)
        Next
    End Sub
    ''' <summary>
    ''' Swaps two folders' SortOrder values. A 0, which GetMenuSortOrder also returns for missing
    ''' rows, is replaced by the node's own ID. First node 10 with order 0 and second node 12 with
    ''' order 3 end with 3 and 10.
    ''' </summary>
    Public Sub ChangeNodeOrder(ByVal FirstNodeID As Integer, ByVal SecondNodeID As Integer)
        Dim FirstNodeSortOrder As Integer = GetMenuSortOrder(FirstNodeID)
        Dim SecondNodeSortOrder As Integer = GetMenuSortOrder(SecondNodeID)
        If FirstNodeSortOrder = 0 Then FirstNodeSortOrder = FirstNodeID
        If SecondNodeSortOrder = 0 Then SecondNodeSortOrder = SecondNodeID
        UpdateMenuSortOrder(FirstNodeID, SecondNodeSortOrder)
        UpdateMenuSortOrder(SecondNodeID, FirstNodeSortOrder)
    End Sub
    Public Function UpdateMenuSortOrder(ByVal NodeID As Integer, ByVal SortOrder As Integer) As Boolean
        Dim sqlCommandText As String
        sqlCommandText = "UPDATE MenuData SET SortOrder = " & SortOrder & " Where NodeID = " & NodeID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Collection of distinct symbol names keyed by the name itself. Collection keys ignore case,
    ''' so two names that differ only in case make Add throw.
    ''' </summary>
    Public Function GetSymbolsNames() As Microsoft.VisualBasic.Collection
        Dim oCol As New Microsoft.VisualBasic.Collection
        Dim sqlCommandText As String = "Select distinct DrawingName from GN_PAGEDATA "
        Dim oTable As DataTable
        oTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "SymbolNames")
        If oTable IsNot Nothing Then
            For Each oRowTemp As DataRow In oTable.Rows
                oCol.Add(oRowTemp("DrawingName"), CType(oRowTemp("DrawingName"), String))
            Next
        End If
        Return oCol
    End Function

    ''' <summary>
    ''' Returns folders holding symbols of any listed type, by SortOrder. {2, 5} appends
    ''' GN_PAGEDATA.ComponentTypeID IN (2,5), and a single ID appends an equality. The result table
    ''' is named PageData.
    ''' </summary>
    Public Function GetManuDataWithComponentType(ByVal ComponentTypeId() As Integer) As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select distinct MenuData.NodeID,MenuData.NodeName,MenuData.ParentID,MenuData.SortOrder from MenuData,GN_PAGEDATA where MenuData.NodeID=GN_PAGEDATA.NodeID and"
        Dim strConditionTypeIds As String = ""
        If ComponentTypeId.Length = 1 Then
            strConditionTypeIds = strConditionTypeIds + " GN_PAGEDATA.ComponentTypeID = " & ComponentTypeId(0)
        ElseIf ComponentTypeId.Length > 1 Then
            strConditionTypeIds = " GN_PAGEDATA.ComponentTypeID IN (" & ComponentTypeId(0)
            For i As Integer = 1 To ComponentTypeId.Length - 1
                strConditionTypeIds = strConditionTypeIds + "," & ComponentTypeId(i)
            Next
            strConditionTypeIds = strConditionTypeIds + ")"
        End If

        If strConditionTypeIds <> String.Empty Then
            sqlCommandText = sqlCommandText + strConditionTypeIds
        End If
        sqlCommandText = sqlCommandText + " order by MenuData.SortOrder"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageData")
    End Function
    ''' <summary>
    ''' Grows the folders that hold matching symbols into a connected tree. NodeID becomes the
    ''' primary key so Rows.Contains can test membership, and the list is copied. For each starting
    ''' row, GetParent walks up ParentID, the third column, importing each missing ancestor from the
    ''' full list. Folder 7 whose parent 3 has root parent 1 adds 3 and 1. Nothing comes back when
    ''' the first query fails.
    ''' </summary>
    Public Function GetCompleteManuDataWithComponentType(ByVal ComponentTypeId() As Integer) As DataTable
        Dim oShortMenuData As DataTable
        oShortMenuData = GetManuDataWithComponentType(ComponentTypeId)
        Dim oMenudata As DataTable = GetMenuDataNodeIDANDNAME()
        If oShortMenuData IsNot Nothing Then
            Dim PrimaryKeyColumns(1) As DataColumn
            Dim NodeIDColumn As DataColumn
            NodeIDColumn = oShortMenuData.Columns("NodeID")
            NodeIDColumn.ColumnName = "NodeID"
            ' A filled column's DataType can only be set to its current type, so the provider must
            ' already return NodeID as Int32.
            NodeIDColumn.DataType = System.Type.GetType("System.Int32")
            PrimaryKeyColumns(0) = NodeIDColumn
            oShortMenuData.PrimaryKey = PrimaryKeyColumns

            Dim oCompleteMenuData As New DataTable("MenuData")
            oCompleteMenuData = oShortMenuData.Copy()
            ' Rows imported during the loop land in the copy, not in oShortMenuData, so only the
            ' starting folders drive the walk and GetParent climbs the rest.
            For oCount As Integer = 0 To oShortMenuData.Rows.Count - 1
                GetParent(oShortMenuData.Rows(oCount).Item(2), oShortMenuData, oCompleteMenuData, oMenudata)
            Next

            Return oCompleteMenuData
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Stops at a root, at a parent already in the starting list, or at one already imported.
    ''' Otherwise it copies the parent's row from the full list and recurses on that row's ParentID.
    ''' The filter quotes the number and DataTable converts it to the column type. A parent missing
    ''' from the full list leaves foundRows empty, and indexing it throws.
    ''' </summary>
    Private Sub GetParent(ByVal ParentID As Integer, ByVal oMenudata As DataTable, ByRef otable As DataTable, ByVal oMaintable As DataTable)
        Dim foundRows() As DataRow
        'if it exists in both dont bother to search, go to the next Parentid. 
        If ParentID = 0 Then Exit Sub
        If oMenudata.Rows.Contains(ParentID) = True Then Exit Sub

        foundRows = oMaintable.Select("NodeID='" & ParentID & "'")
        ' foundRows(0)(0) is the parent's NodeID. Two branches that meet at one ancestor would
        ' otherwise import it twice under the same key.
        If otable.Rows.Contains(foundRows(0)(0)) = True Then Exit Sub
        'here the maintable will have the parent id and the short tabel will not have it. So take that row and put it into the shorttable 
        otable.ImportRow(foundRows(0))
        If foundRows(0)(2) <> 0 Then
            GetParent(foundRows(0)(2), oMenudata, otable, oMaintable)
        End If

    End Sub
    Public Function GetSymbolNodeIDDetails(ByVal NodeID As Integer) As DataTable
        Dim sqlCommandText As String = "Select NodeID,NodeName,ParentID,SortOrder from MenuData Where NodeID =" & NodeID
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "NodeIDDetails")
    End Function

    ''' <summary>
    ''' Same write as UpdatePageData plus VESTModified and ModifiedBy, but inside a transaction with
    ''' the helper's error handling. With no As clause the return type is Object, carrying the
    ''' helper's Boolean.
    ''' </summary>
    Public Function UpdatePageDataNew(ByVal DrawingName As String, ByVal NodeID As Integer, ByVal Path As String, ByVal IsStackable As Boolean, ByVal ComponentTypeID As Integer, ByVal ApplicationID As Integer, ByVal DateCreated As Date, ByVal DateModified As Date, ByVal VESTModified As Date, ByVal ModifiedBy As String)
        Dim sqlCommandText As String
        sqlCommandText = "Update GN_PAGEDATA set NodeID=" & NodeID & ", Path='" & EscapeSqlText(Path) & "',IsStackable=" & GetBooleanValue(IsStackable) & ",ComponentTypeID=" & ComponentTypeID & ",ApplicationID=" & ApplicationID & ",DateCreated ='" & GetDate(DateCreated) & "' ,DateModified= '" & GetDate(DateModified) & "' ,VESTModified= '" & GetDate(VESTModified) & "' ,ModifiedBy= '" & EscapeSqlText(ModifiedBy) & "'   where DrawingName='" & EscapeSqlText(DrawingName) & "'"
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' Points oConn at the Access file at StrPath, swallows any error, and in Finally closes the
    ''' connection and restores the previous one.
    ''' </summary>
    Public Sub UpdatePageDataNewImport(ByVal DrawingName As String, ByVal NodeID As Integer, ByVal Path As String, ByVal IsStackable As Boolean, ByVal ComponentTypeID As Integer, ByVal ApplicationID As Integer, ByVal DateCreated As Date, ByVal DateModified As Date, ByVal VESTModified As Date, ByVal ModifiedBy As String, ByVal StrPath As String)
        Dim ConnectionString As String = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" & StrPath
        Dim oCmd As OleDbCommand = Nothing
        Dim LibConn As OleDbConnection = oConn
        Try
            oConn = New OleDbConnection(ConnectionString)
            ' If Open fails, oConn already holds the new unopened connection. Closing it in
            ' Finally does nothing, and the library connection is still restored.
            oConn.Open()
            Dim sqlCommandText As String
            sqlCommandText = "Update GN_PAGEDATA set NodeID=" & NodeID & ", Path='" & EscapeSqlText(Path) & "',IsStackable=" & GetBooleanValue(IsStackable) & ",ComponentTypeID=" & ComponentTypeID & ",ApplicationID=" & ApplicationID & ",DateCreated ='" & GetDate(DateCreated) & "' ,DateModified= '" & GetDate(DateModified) & "' ,VESTModified= '" & GetDate(VESTModified) & "' ,ModifiedBy= '" & EscapeSqlText(ModifiedBy) & "'   where DrawingName='" & EscapeSqlText(DrawingName) & "'"
            oCmd = New OleDbCommand(sqlCommandText, oConn)
            oCmd.ExecuteNonQuery()
        Catch ex As Exception
        Finally
            oConn.Close()
            oConn = LibConn
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
            oCmd = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds ModifiedBy and VESTModified through the fill helper. A failure, for example when the
    ''' columns already exist, gives Nothing; success gives an empty table.
    ''' </summary>
    Public Function AlterLocalTable() As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "ALTER TABLE GN_PAGEDATA add ModifiedBy string , VESTModified Date"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "LocalTableAfterModified")
    End Function

    ''' <summary>
    ''' Ensures ModifiedBy and VESTModified exist, then stamps DateModified with the current time.
    ''' When IsSubsystem is False, ModifiedBy gets Environment.UserName, which places the row in the
    ''' queries that exclude 'VEST'.
    ''' </summary>
    Public Function UpdateDateModified(ByVal SymbolName As String, ByVal IsSubsystem As Boolean) As Boolean
        CheckMissingColumnAndInsertNew()
        Dim sqlCommandText As String
        sqlCommandText = "UPDATE GN_PAGEDATA SET "
        sqlCommandText = sqlCommandText & " DateModified='" & GetDate(Date.Now) & "'"
        If Not IsSubsystem Then
            sqlCommandText = sqlCommandText & ", ModifiedBy= '" & EscapeSqlText(Environment.UserName) & "'"
        End If
        sqlCommandText = sqlCommandText & " WHERE DrawingName =" & AddQuotes(SymbolName)
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function
    ''' <summary>
    ''' A TOP 1 read is enough because the adapter builds every column even from zero rows. Any
    ''' error, including a missing table, reads as the column being absent.
    ''' </summary>
    Private Function CheckIfColumnExists(ByVal TableName As String, ByVal ColumnName As String) As Boolean
        Try
            Dim sqlCommandText As String = "Select TOP 1 * from " & TableName & ""
            Dim sTable As New DataTable
            Dim odataAdapter As New OleDbDataAdapter(sqlCommandText, oConn)
            odataAdapter.Fill(sTable)
            Dim columnIndex As Integer = sTable.Columns.IndexOf(ColumnName)
            If columnIndex = -1 Then ' Columnname does not exist 
                Return False
            Else
                Return True
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds ModifiedBy as Text and VESTModified as Date when each is missing, reading the schema
    ''' once per column; failures are swallowed.
    ''' </summary>
    Public Sub CheckMissingColumnAndInsert()
        Try

            If CheckIfColumnExists("GN_PAGEDATA", "ModifiedBy") = False Then
                Dim sqlCommandText As String = "ALTER TABLE GN_PAGEDATA ADD ModifiedBy Text;"
                TransactedCommandExicuteNonQuery(sqlCommandText)
            End If
            If CheckIfColumnExists("GN_PAGEDATA", "VESTModified") = False Then
                Dim sqlCommandText As String = "ALTER TABLE GN_PAGEDATA ADD VESTModified Date;"
                TransactedCommandExicuteNonQuery(sqlCommandText)
            End If

        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Same as CheckMissingColumnAndInsert with a single schema read. If that read returns Nothing,
    ''' the Columns access throws, the empty Catch absorbs it, and no column is added.
    ''' </summary>
    Public Sub CheckMissingColumnAndInsertNew()
        Try
            Dim sTable As DataTable = GetPageDataColumns()
            Dim columnIndex As Integer
            columnIndex = sTable.Columns.IndexOf("ModifiedBy")
            If columnIndex = -1 Then
                Dim sqlCommandText As String = "ALTER TABLE GN_PAGEDATA ADD ModifiedBy Text;"
                TransactedCommandExicuteNonQuery(sqlCommandText)
            End If
            columnIndex = sTable.Columns.IndexOf("VESTModified")
            If columnIndex = -1 Then
                Dim sqlCommandText As String = "ALTER TABLE GN_PAGEDATA ADD VESTModified Date;"
                TransactedCommandExicuteNonQuery(sqlCommandText)
            End If
        Catch

        End Try
    End Sub
    Public Function GetPageDataColumns() As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select TOP 1 * from GN_PAGEDATA"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PagedataColumns")
    End Function
    ''' <summary>
    ''' Returns folders whose NodeName contains the text anywhere. A quote is doubled, while % and _
    ''' in the text act as wildcards themselves.
    ''' </summary>
    Public Function FetchSearchData(ByVal SearchString As String) As DataTable
        Dim sqlCommandText As String = "Select * from MenuData where NodeName Like '%" & EscapeSqlText(SearchString) & "%'"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "SearchHLE")
    End Function

    ''' <summary>
    ''' Reopens oConn if closed. A missing row, a NULL or any error falls out of the Try and gives
    ''' the Date default, 1 January 0001.
    ''' </summary>
    Public Function GetDateModifiedOfSelectedItem(ByVal Dname As String) As Date
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            Dim sqlCommandText As String = "Select DateModified from GN_PAGEDATA where DrawingName='" & EscapeSqlText(Dname) & "'"
            Dim oCmd = New OleDbCommand(sqlCommandText, oConn)
            Return oCmd.ExecuteScalar
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' A NULL ModifiedBy cannot convert to String, so it throws and returns NONE, as any error
    ''' does; a missing row returns Nothing.
    ''' </summary>
    Public Function GetModifiedByOfSelectedItem(ByVal Dname As String) As String

        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            Dim sqlCommandText As String = "Select ModifiedBy from GN_PAGEDATA where DrawingName='" & EscapeSqlText(Dname) & "'"
            Using oCmd As OleDbCommand = New OleDbCommand(sqlCommandText, oConn)
                Return oCmd.ExecuteScalar
            End Using
        Catch ex As Exception
            Return "NONE"
        End Try

    End Function

    ''' <summary>
    ''' Returns the NodeID of the first folder with this name anywhere in the tree. No row gives 0,
    ''' and errors reach the caller.
    ''' </summary>
    Public Function getNodeIdFromMenuDataLocal(ByVal CName As String) As Integer
        Dim sqlCommandText As String = "Select NodeId from MenuData where NodeName='" & EscapeSqlText(CName) & "'"
        Dim oCmd = New OleDbCommand(sqlCommandText, oConn)
        Return oCmd.ExecuteScalar()

    End Function

    Public Function getNodeNFolderIdsFromMenuDataLocal() As DataTable
        Dim sqlCommandText As String = "Select NodeId, FolderId from MenuData"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuDataFolders")
    End Function

    ''' <summary>
    ''' FolderID is matched as the lowercase hyphenated GUID text. A missing row, a NULL or an error
    ''' all give 0.
    ''' </summary>
    Public Function getNodeIdFromMenuDataLocalByFolderID(ByVal CName As Guid) As Integer
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            Dim sqlCommandText As String = "Select NodeID from MenuData where FolderID='" & CName.ToString & "'"
            Dim oCmd = New OleDbCommand(sqlCommandText, oConn)
            Return oCmd.ExecuteScalar()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns every folder with exactly this name, across all parents.
    ''' </summary>
    Public Function GetNodeNameTableFromNodeIdMenuDataLocal(ByVal NodeName As String) As DataTable
        Dim sqlCommandText As String = "Select * from MenuData where NodeName='" & EscapeSqlText(NodeName) & "'"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "NodeNameTable")
    End Function
    Public Function GetNodeIdFromParentIdTableMenuDataLocal(ByVal NodeId As Integer) As DataTable
        Dim sqlCommandText As String = "Select * from MenuData where ParentID=" & NodeId & ""
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "ParentIdTable")
    End Function

    Public Function GetNodeDataTable(ByVal NodeId As Integer) As DataTable
        Dim sqlCommandText As String = "Select * from GN_PAGEDATA where NodeId=" & NodeId & ""
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "NodeDataTable")
    End Function
    Public Sub SETMODIFIEDBY(ByVal Dname As String)
        Try
            Dim sqlCommandText As String = "Update GN_PAGEDATA SET ModifiedBy=NULL"
            Dim oCmd = New OleDbCommand(sqlCommandText, oConn)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' A missing row, NULL or error gives the Date default; unlike its neighbours it does not
    ''' reopen a closed connection.
    ''' </summary>
    Public Function GetDateCreatedOfSelectedItem(ByVal Dname As String) As Date
        Try
            Dim sqlCommandText As String = "Select DateCreated from GN_PAGEDATA where DrawingName='" & EscapeSqlText(Dname) & "'"
            Dim oCmd = New OleDbCommand(sqlCommandText, oConn)
            Return oCmd.ExecuteScalar
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Reopens a closed connection first; a missing row, NULL or error gives 1 January 0001.
    ''' </summary>
    Public Function GetVESTModifiedOfSelectedItem(ByVal Dname As String) As Date
        Try
            If oConn.State = ConnectionState.Closed Then
                oConn.Open()
            End If
            Dim sqlCommandText As String = "Select VESTModified from GN_PAGEDATA where DrawingName='" & EscapeSqlText(Dname) & "'"
            Dim oCmd = New OleDbCommand(sqlCommandText, oConn)
            Return oCmd.ExecuteScalar
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' The numeric ID is returned as String. A missing row returns Nothing, and errors, including a
    ''' failed reopen, reach the caller.
    ''' </summary>
    Public Function GetComponentTypeID(ByVal Dname As String) As String

        If oConn.State = ConnectionState.Closed Then
            oConn.Open()
        End If
        Dim sqlCommandText As String = "Select ComponentTypeID from GN_PAGEDATA where DrawingName='" & EscapeSqlText(Dname) & "'"
        Dim oCmd = New OleDbCommand(sqlCommandText, oConn)
        Return oCmd.ExecuteScalar

    End Function

    ''' <summary>
    ''' Reads a SymbolName column from the symbol's row; errors reach the caller.
    ''' </summary>
    Public Function GetSymbolName(ByVal Dname As String) As String
        Dim sqlCommandText As String = "Select SymbolName from GN_PAGEDATA where DrawingName='" & EscapeSqlText(Dname) & "'"
        Dim oCmd = New OleDbCommand(sqlCommandText, oConn)
        Return oCmd.ExecuteScalar
    End Function

    ''' <summary>
    ''' Only the first name of the 1-based collection is bound to the ? parameter; the others are
    ''' not queried.
    ''' </summary>
    Public Function FetchDataTablebyDrawingNamesMod(ByVal DrawingNames As Microsoft.VisualBasic.Collection) As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select * FROM GN_PAGEDATA WHERE DrawingName=?"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "tempTable", DrawingNames(1))
    End Function

    ''' <summary>
    ''' Reads from another Access file through its own connection and leaves oConn alone. Finally
    ''' closes that connection whether the fill succeeds or throws. Errors reach the caller,
    ''' including a failed Open, which happens before the Try. An empty collection gives IN ().
    ''' </summary>
    Public Function FetchDataTablebyDrawingNamesImport(ByVal DrawingNames As Microsoft.VisualBasic.Collection, ByVal Path As String) As DataTable
        Dim ConnectionString As String = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" & Path
        Dim LibConnection = New OleDbConnection(ConnectionString)
        LibConnection.Open()
        Try

        Dim sqlCommandText As String
        sqlCommandText = "Select * FROM GN_PAGEDATA WHERE DrawingName IN ("
        Dim count As Integer = DrawingNames.Count
        For i As Integer = 1 To count
            If i <> 1 Then
                sqlCommandText = sqlCommandText + ","
            End If
            sqlCommandText = sqlCommandText & "'" & EscapeSqlText(DrawingNames(i)) & "'"
        Next
        sqlCommandText = sqlCommandText + ")"
        Dim oTable As New DataTable
        Using oDataAdapter As New OleDbDataAdapter(sqlCommandText, LibConnection)
            oDataAdapter.Fill(oTable)
        End Using
        Return oTable
        Finally
            LibConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns all columns for one symbol, or Nothing on error.
    ''' </summary>
    Public Function GetDrawingData(ByVal dwgName As String) As DataTable

        Dim sqlCommandText As String
        sqlCommandText = "Select * FROM GN_PAGEDATA WHERE DrawingName = '" + EscapeSqlText(dwgName) + "'"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "Drawing Info Table")

    End Function


    ''' <summary>
    ''' Points oConn at the Access file at Path, then closes it and restores the previous
    ''' connection. ChangeFolderIDDataType therefore runs against that file too. The name gets
    ''' no N prefix because this target is always Access.
    ''' </summary>
    Public Function AddMenuItemImport(ByVal ParentNodeID As Integer, ByVal NodeName As String, ByVal IsStackable As Boolean, ByVal SortOrder As Integer, ByVal FolderID As String, ByVal Path As String) As Boolean
        Dim ConnectionString As String = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" & Path
        Dim LibConn As OleDbConnection = oConn
        Dim ImportConn As New OleDbConnection(ConnectionString)
        ' Open comes before the swap, so a failed Open throws with oConn unchanged.
        ImportConn.Open()
        oConn = ImportConn
        ChangeFolderIDDataType()

        Dim sqlCommandText As String
        sqlCommandText = "Insert into MenuData (NodeName,ParentID, IsStackable,SortOrder,FolderID) values(" & AddQuotes(NodeName) & ", " & ParentNodeID & "," & GetBooleanValue(IsStackable) & "," & SortOrder & ", '" & EscapeSqlText(FolderID) & "')"
        Dim isInserted As Boolean = TransactedCommandExicuteNonQuery(sqlCommandText)
        oConn.Close()
        oConn = LibConn
        Return isInserted
    End Function

    ''' <summary>
    ''' The helper opens its connection before its own Try, so a failed Open is caught here and
    ''' gives an empty table.
    ''' </summary>
    Public Function GetNumberOfUpdatesForImportLibrary(ByVal Path As String) As DataTable
        Dim oTable As DataTable
        Try
            Dim sqlCommandText As String
            sqlCommandText = "Select * FROM GN_PAGEDATA"
            oTable = FillUsingAdapterAndReturnDataTableForImportLibrary(sqlCommandText, "tempTable", Path)
            Return oTable
        Catch ex As Exception
            Return New DataTable()
        End Try

    End Function
    ''' <summary>
    ''' Points oConn at a connection to Path. It is closed after the fill, whether or not it
    ''' succeeds, and the previous connection is restored. On an OleDbException an empty table
    ''' is returned.
    ''' </summary>
    Private Function FillUsingAdapterAndReturnDataTableForImportLibrary(ByVal sqlselectCommand As String, ByVal TableName As String, ByVal Path As String) As DataTable
        Dim oTable As New DataTable(TableName)
        Dim ConnectionString As String = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" & Path
        Dim LibConn As OleDbConnection = oConn
        Dim ImportConn As New OleDbConnection(ConnectionString)
        ' A failed Open throws before the Try and the swap, so oConn keeps the library connection
        ' and the caller sees the exception.
        ImportConn.Open()
        oConn = ImportConn
        Try
            Using oDataAdapter As New OleDbDataAdapter(sqlselectCommand, oConn)
                oDataAdapter.Fill(oTable)
            End Using
            Return oTable
        Catch ex As OleDbException
            Return New DataTable()
        Finally
            oConn.Close()
            oConn = LibConn
        End Try
    End Function
    ''' <summary>
    ''' The fill helper returns Nothing on errors instead of throwing, so callers can receive
    ''' Nothing rather than an empty table.
    ''' </summary>
    Public Function GetNumberOfUpdates() As DataTable
        Dim oTable As DataTable
        Try
            Dim sqlCommandText As String
            sqlCommandText = "Select * FROM GN_PAGEDATA"
            oTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "tempTable")
            Return oTable
        Catch ex As Exception
            Return New DataTable()
        End Try

    End Function
    ''' <summary>
    ''' Binds each ID of the 1-based collection to its own ? placeholder: IDs 4 and 8 give IN (?,?)
    ''' bound to 4 and then 8. An empty collection yields IN (), so the fill returns Nothing.
    ''' </summary>
    Public Function GetDwgNameAndPathbyCompID(ByVal oCompID As Collection) As DataTable
        Dim oTable As DataTable
        Try
            Dim sqlCommandText As String
            sqlCommandText = "Select DrawingName, Path FROM GN_PAGEDATA where ComponentTypeID IN ("
            Dim count As Integer = oCompID.Count
            ' An upper bound of count - 1 gives one slot per ID and a zero-length array for an
            ' empty collection; the array is passed whole as the ParamArray.
            Dim CompIDValues(count - 1) As Object
            For i As Integer = 1 To count
                If i <> 1 Then
                    sqlCommandText += ","
                End If
                sqlCommandText = sqlCommandText & "?"
                CompIDValues(i - 1) = oCompID(i)
            Next
            sqlCommandText = sqlCommandText + ")"
            oTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "tempTable", CompIDValues)
            Return oTable
        Catch ex As Exception
            Return New DataTable()
        End Try
    End Function

    Public Function GetDwgNameAndPathbyCompID(ByVal oCompID As Integer) As DataTable
        Dim oTable As DataTable
        Try
            Dim sqlCommandText As String
            sqlCommandText = "Select DrawingName, Path FROM GN_PAGEDATA where ComponentTypeID =" & oCompID
            oTable = FillUsingAdapterAndReturnDataTable(sqlCommandText, "tempTable")
            Return oTable
        Catch ex As Exception
            Return New DataTable()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per symbol in the folder, duplicates included.
    ''' </summary>
    Public Function GetComponentTypeIDFromNode(ByVal NodeID As Integer) As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "SELECT ComponentTypeID,ApplicationID FROM GN_PAGEDATA where NodeID=" & NodeID
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "PageData")
    End Function

    ''' <summary>
    ''' Returns folders holding at least one symbol whose ModifiedBy is not 'VEST' or is NULL, by
    ''' SortOrder.
    ''' </summary>
    Public Function GetManuDataforUserModified() As DataTable
        Dim sqlCommandText As String
        sqlCommandText = "Select distinct MenuData.NodeID,MenuData.NodeName,MenuData.ParentID,MenuData.SortOrder from MenuData,GN_PAGEDATA where MenuData.NodeID=GN_PAGEDATA.NodeID and "
        sqlCommandText = sqlCommandText + " (GN_PAGEDATA.ModifiedBy <> 'VEST' or GN_PAGEDATA.ModifiedBy is null) order by MenuData.SortOrder"
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "MenuData")
    End Function
    Public Function GetSymbolNodeDetailsNew() As DataTable
        Dim sqlCommandText As String = "Select * from MenuData "
        Return FillUsingAdapterAndReturnDataTable(sqlCommandText, "SymbolNodeDetails")
    End Function

    ''' <summary>
    ''' Moves the symbols of one folder to another NodeID without touching MenuData.
    ''' </summary>
    Public Function UpdateNodeId(ByVal NewNodeID As Integer, ByVal OldNodeID As Integer) As Boolean

        Dim sqlCommandText As String = "UPDATE GN_PAGEDATA SET NodeID=" & NewNodeID & " WHERE NodeID=" & OldNodeID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)

    End Function

    ''' <summary>
    ''' Formats a date for quoting in SQL text. For SQL Server it is yyyy-MM-dd HH:mm:ss.000, so
    ''' 14:07:09.6 on 5 March 2021 gives 2021-03-05 14:07:09.000 with the milliseconds dropped. For
    ''' Access it is the current culture's general format, for example 3/5/2021 2:07:09 PM under
    ''' en-US.
    ''' </summary>
    Public Function GetDate(ByVal oDate As Date) As String
        If mvrHyDrawUtility Is Nothing Then
            ' The utility object is created on first need and read late-bound for its
            ' UseSQLLibrary flag.
            mvrHyDrawUtility = New HyDrawLibraryManager_Utility.CUtility()
        End If
        If mvrHyDrawUtility.UseSQLLibrary Then
            Return oDate.ToString("yyyy-MM-dd HH:mm:ss.000")
        Else
            Return oDate.ToString
        End If


    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal: O'Neil becomes
    ''' O''Neil. Nothing and DBNull both give an empty string through Convert.ToString.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
