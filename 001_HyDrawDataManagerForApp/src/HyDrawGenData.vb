' Wraps one OleDb connection to the HyDraw data store, either a HyDrawData.mdb file or a SQL
' Server catalog, and offers lookups and edits for libraries, units, unit categories and
' connection properties. The constructor picks the backend from utility settings and opens oConn,
' which the instance's queries share until CloseConnection or Dispose. Many methods build SQL text
' and pass it to private helpers that read a scalar, fill a DataTable or run one statement in its
' own transaction, mapping failures to 0, empty text, False or Nothing. Upgrade methods add
' missing tables and columns and merge unit data from migration XML files, matching rows by
' internal name.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access
Imports System.Data.SqlClient
Imports VestLocalization
Imports HyDrawSystem.Utilities
Imports System.Environment
Imports HyDrawLibraryManager_Utility
Imports Microsoft.Win32

''' <summary>
''' Class that provide gerneric operation on data
''' </summary>
Public Class HyDrawGenData
    Implements IDisposable


    ''' <summary>
    ''' The single connection created and opened by the constructor and used by every query this
    ''' instance issues. If opening failed, the object still exists with a closed connection. The
    ''' catch-all scalar helpers then return their fallback values, while DataAdapter.Fill opens a
    ''' closed connection on its own for the duration of each call. CloseConnection sets it to
    ''' Nothing.
    ''' </summary>
    Public oConn As OleDb.OleDbConnection
    ''' <summary>
    ''' Filled only on the SQL Server path. Besides building the connection string, it masks the
    ''' password in the log line and is passed to CheckDBExistence when opening fails. On the Access
    ''' path it stays Nothing, so the logged string is left unmasked.
    ''' </summary>
    Dim plainTextPwd As String
    Dim connectionString As String
    Dim plainTextUserName As String
    ''' <summary>
    ''' Full path of the .mdb file, set only on the Access path. The DAO code in
    ''' AddColumnsToUnitCategory and UpdateLibraryDetailsForHyDrawCAD2018 opens this path directly,
    ''' so those steps depend on Access mode.
    ''' </summary>
    Public datapath As String
    ''' <summary>
    ''' Catalog name used for SQL Server. The constructor's Try replaces this default with the
    ''' utility object's SQLHyDrawData, and PrevLibName is compared against it when opening fails.
    ''' </summary>
    Public HyDrawData As String = "HyDrawData"
    Private mvarComponentData As ComponentData
    Private disposed As Boolean = False
    ''' <summary>
    ''' Supplies localized message text for the connection errors and, in the upgrade code, the
    ''' localized line type names written into ConnectionLineType.
    ''' </summary>
    Private oResManager As New VestLocalization.ResManager()
    ''' <summary>
    ''' Shared across all instances. It remembers the last SQL library name whose open failed
    ''' because the catalog was missing. With showMsg 0, the first failure for a name exits quietly,
    ''' and a repeat for the same name goes on to the error message.
    ''' </summary>
    Private Shared PrevLibName As String = String.Empty
    ''' <summary>
    ''' Relative folder appended to the CommonApplicationData path. Every migration XML read below
    ''' comes from its Migration subfolder, for example ...\VEST\HyDraw Library Manager
    ''' 2022\Migration\Unit.xml.
    ''' </summary>
    Dim LibPath As String = "\VEST\HyDraw Library Manager 2022"

    ''' <summary>
    ''' Initilize a connection to HyDrawData.mdb in the data folder, or to the SQL Server library database.
    ''' </summary>
    Public Sub New(Optional DataFolder As String = "", Optional HydrawUtility As Object = Nothing, Optional showMsg As Int16 = 0)
        ' Reading the settings is wrapped so that any failure falls back to the Access file with
        ' empty credentials, including a missing member on a late-bound HydrawUtility. HyDrawData
        ' keeps whatever value it held when the failure struck.
        Try
            If HydrawUtility Is Nothing Then
                ' With no utility passed in, a new CUtility is created and kept in outility.
                ' Otherwise the caller's object is read through late binding, so it only needs
                ' properties with these names.
                outility = New CUtility
                UseSQLLibrary = outility.UseSQLLibrary
                SQLServerName = outility.SQLServerName
                SQLUserName = outility.SQLUserName
                SQLPassword = outility.SQLPassword
                HyDrawData = outility.SQLHyDrawData
            Else
                UseSQLLibrary = HydrawUtility.UseSQLLibrary
                SQLServerName = HydrawUtility.SQLServerName
                SQLUserName = HydrawUtility.SQLUserName
                SQLPassword = HydrawUtility.SQLPassword
                HyDrawData = HydrawUtility.SQLHyDrawData
            End If

        Catch
            UseSQLLibrary = False
            SQLServerName = String.Empty
            SQLUserName = String.Empty
            SQLPassword = String.Empty
        End Try

        If UseSQLLibrary = False Then
            ' An empty or blank DataFolder falls back to DataFodlerPath, so New() with no
            ' arguments opens HyDrawData.mdb in the default data folder.
            If DataFolder.Trim = String.Empty Then
                DataFolder = DataFodlerPath
            End If
            datapath = DataFolder & "\HyDrawData.mdb"
            connectionString = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" & datapath
        Else
            SetEncryptor()
            ' SQLUserName and SQLPassword go through DecryptText before use. The plain values are
            ' kept in fields because the failure handler below passes them to CheckDBExistence.
            plainTextUserName = DecryptText(SQLUserName)
            plainTextPwd = DecryptText(SQLPassword)
            ' The SQL Server path still uses OleDb, through the SQLOLEDB provider, so every method
            ' below runs the same OleDbCommand code against either backend. Only the SQL text
            ' differs, where helpers such as GetBooleanValue and GetDataType are spliced in.
            connectionString = "Provider=SQLOLEDB;Data Source=" & SQLServerName & ";Initial Catalog=" & HyDrawData & ";User id=" & plainTextUserName & ";Password=" & plainTextPwd & ";"
        End If
        oConn = New OleDb.OleDbConnection(connectionString)
        Try
            ' Opening happens once here and no method calls Open again. ExecuteScalar and
            ' ExecuteNonQuery on a closed connection throw, which the helpers turn into their
            ' defaults, whereas DataAdapter.Fill opens the connection itself for each fill.
            oConn.Open()
            ' When there is a password, it is replaced by **** before the connection string is
            ' logged. On the Access path there is none, and the string is logged unchanged.
            ComponentData.Log("HyDrawData Con String = " & If(String.IsNullOrEmpty(plainTextPwd), connectionString, connectionString.Replace(plainTextPwd, "****")))
        Catch ex As InvalidOperationException
            ComponentData.Log("HyDrawData Opex = " & ex.Message)
            If Not ConnErrorMsgShown Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & oResManager.GetString("MicrosoftAccessDatabaseEngine201064BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), , "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & oResManager.GetString("MicrosoftAccessDatabaseEngine201032BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), , "HyDraw Data Manager")
                End If

            End If

        Catch ex As System.Runtime.InteropServices.SEHException
            If Not ConnErrorMsgShown Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    Dim ErrorMsg As String
                    If Is32BitAccess() Then
                        ErrorMsg = oResManager.GetString("YouAreUsing32BitMicrosoftAccessDriverIn64BitOperatingSystemPleaseReconfigure64BitMicrosoftAccessDriverAndTryAgain")
                    Else
                        ErrorMsg = oResManager.GetString("PleaseMakeSure32BitMicrosoftOfficeIsNotInstalledAsThisWillCauseConfigurationInconsistenciesWithThe64BitMicrosoftAccessDriverUsedInTheProgram")
                    End If
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & ErrorMsg, , "HyDraw Data Manager")

                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & ex.Message, , "HyDraw Data Manager")

                End If
            End If
            ComponentData.Log(ex.Message & " HyDrawData Con Open SEHException")
        Catch ex As Exception
            ' Any other failure on the SQL path first checks whether the catalog exists. With
            ' showMsg 0, a missing catalog whose name differs from PrevLibName is recorded and the
            ' constructor returns silently. With showMsg 1, any missing catalog returns silently.
            ' Other showMsg values, and catalogs that do exist, reach the log and message below.
            If UseSQLLibrary = True Then
                If showMsg = 0 Then
                    ' VB's And evaluates both sides, so CheckDBExistence is queried even when the
                    ' name already equals PrevLibName. In that repeat case the whole condition is
                    ' False and the code falls through to the message.
                    If PrevLibName.Equals(HyDrawData) = False And CheckDBExistence(HyDrawData, plainTextUserName, plainTextPwd) = False Then
                        PrevLibName = HyDrawData
                        Exit Sub
                    End If
                ElseIf showMsg = 1 And CheckDBExistence(HyDrawData, plainTextUserName, plainTextPwd) = False Then
                    PrevLibName = HyDrawData
                    Exit Sub
                End If
            End If

            ' Reached for Access failures, for SQL failures on an existing catalog, and for the
            ' repeated or unrecognised showMsg cases. The connection object stays assigned but
            ' closed.
            Log(ex.StackTrace & " Exception Message :" & ex.Message & " HyDrawData Con Open")
            If Not ConnErrorMsgShown Then
                ConnErrorMsgShown = True
                MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & ex.Message, , "HyDraw Data Manager")
            End If
        End Try
    End Sub
    Public Function GetPropertiesType() As DataTable
        Dim sqlstr As String = "SELECT * From PropertyDataType"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "PropertyDataType")
    End Function
    Public Function GetApplications() As DataTable
        Dim sqlstr As String = "Select Application , ApplicationID From Applications order by ApplicationID"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "ApplicationType")
    End Function
    Public Function GetLibraryDetailsList() As DataTable
        Dim sqlstr As String = "Select * from LibraryDetails order by LibraryName"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "LibraryData")
    End Function
    Public Function GetLibraryDetail(LibraryID As Integer) As DataTable
        Dim sqlstr As String = "Select * from LibraryDetails Where ID = " & LibraryID
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "LibraryData")
    End Function
    ''' <summary>
    ''' Get Library Details
    ''' </summary>
    Public Function GetLibraryDetails() As DataTable
        ' GetBooleanValue supplies the literal for False, so the same filter text is built on
        ' either backend. Rows whose IsSubSystem is NULL match neither this query nor the
        ' subsystem query below.
        Dim sqlstr As String = "Select * from LibraryDetails where IsSubSystem=" & GetBooleanValue(False)
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "HyDrawLibraries")
    End Function
    ''' <summary>
    ''' Get Library Details
    ''' </summary>
    Public Function GetLibraryDetailsForSubsystem() As DataTable
        Dim sqlstr As String = "Select * from LibraryDetails where IsSubSystem=" & GetBooleanValue(True)
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "HyDrawLibraries")
    End Function
    ''' <summary>
    ''' Has no IsSubSystem filter, so the result holds the rows of both queries above plus any rows
    ''' where the flag is NULL.
    ''' </summary>
    Public Function GetLibraryDetailsWithSubSystem() As DataTable
        Dim sqlstr As String = "Select * from LibraryDetails"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "HyDrawLibraries")
    End Function
    ''' <summary>
    ''' Fills a new DataTable named TableName. Only OleDbException is turned into Nothing; other
    ''' exceptions reach the caller. A query with no rows still returns a table with its columns and
    ''' zero rows, which callers can tell apart from the Nothing of a failed query.
    ''' </summary>
    Private Function FillUsingAdapterAndReturnDataTable(ByVal sqlselectCommand As String, ByVal TableName As String) As DataTable
        Dim oDT As DataTable
        oDT = New DataTable(TableName)

        Try
            Using adp As New OleDbDataAdapter(sqlselectCommand, oConn)
                adp.Fill(oDT)
            End Using

            Return oDT
        Catch ex As OleDbException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader on oConn with no Using block, so the caller must Close it. The
    ''' connection serves one open reader at a time, and later commands on oConn fail while this one
    ''' stays open. Any failure gives Nothing.
    ''' </summary>
    Private Function GetDataReaderReader(ByVal sqlCommandText As String) As OleDbDataReader

        Dim com As System.Data.OleDb.OleDbCommand
        Try
            com = New OleDbCommand(sqlCommandText, oConn)
            Dim dr As OleDb.OleDbDataReader = com.ExecuteReader
            Return dr
        Catch ex As Exception
            Return Nothing
        Finally
            com = Nothing
        End Try

    End Function
    ''' <summary>
    ''' The subquery selects the IDs whose ParentLibraryID matches, and the outer query turns them
    ''' into names. The Collection holds names in fill order and is empty when there are no
    ''' children. It is Nothing only when the query raised an OleDbException.
    ''' </summary>
    Public Function GetChildLibraryNames(ByVal ParentLibraryID As Integer) As Collection
        Dim sqlstr As String = "Select LibraryName from LibraryDetails Where ID IN (Select ID from LibraryDetails Where ParentLibraryID = " & ParentLibraryID & ")"
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(sqlstr, "ChildLibrary")
        If dt IsNot Nothing Then
            Dim coll As New Collection
            Dim Row As DataRow
            For Each Row In dt.Rows
                coll.Add(Row.Item(0))
            Next
            Return coll
        Else
            Return Nothing
        End If
    End Function
    Public Function GetLibraryPath(ByVal libraryID As Integer) As String
        Dim sqlstr As String = ""
        sqlstr = "Select SymbolLibraryPath from LibraryDetails Where ID = " & libraryID
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    ''' <summary>
    ''' A name with no row yields an empty string, as does a NULL path, because the string helper
    ''' maps both to String.Empty.
    ''' </summary>
    Public Function GetLibraryPath(ByVal libraryName As String) As String
        Dim sqlstr As String = ""
        sqlstr = "Select SymbolLibraryPath from LibraryDetails Where LibraryName = " & AddQuotes(libraryName)
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)

    End Function
    ''' <summary>
    ''' Returns 0 both for a top-level library (ParentLibraryID 0 or NULL) and for an unknown ID.
    ''' The name overload below instead maps a top-level library to its own ID.
    ''' </summary>
    Public Function GetParentLibraryID(ByVal libraryID As Integer) As Integer
        Dim sqlstr As String = ""
        sqlstr = "Select ParentLibraryID from LibraryDetails Where ID = " & libraryID
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function

    Public Function GetLibraryName(ByVal libraryID As Integer) As String
        Dim sqlstr As String = ""
        sqlstr = "Select LibraryName from LibraryDetails Where ID = " & libraryID
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    ''' <summary>
    ''' When several libraries are flagged as default, ExecuteScalar returns the name from whichever
    ''' row comes first. When none is flagged, the result is an empty string.
    ''' </summary>
    Public Function GetDefaultLibrary() As String
        Dim sqlstr As String = ""
        sqlstr = "Select LibraryName from LibraryDetails Where IsDefaultData = " & GetBooleanValue(True)
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetPropertyTypeByID(ByVal propDataType As Integer) As String
        Dim sqlstr As String = ""
        sqlstr = "SELECT PropertyType From PropertyDataType Where PropertyTypeID= " & propDataType
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetPropertyTypeDisplayNameByID(ByVal propDataType As Integer) As String
        Dim sqlstr As String = ""
        sqlstr = "SELECT DisplayName From PropertyDataType Where PropertyTypeID= " & propDataType
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetParentLibraryID(ByVal libraryName As String) As Integer
        Dim sqlstr As String = ""
        sqlstr = "Select ParentLibraryID from LibraryDetails Where LibraryName = " & AddQuotes(libraryName)
        Dim parentLibraryID As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        ' A top-level library counts as its own parent. For a library with ID 7 and
        ' ParentLibraryID 0 the result is 7, and for a child with ParentLibraryID 7 it is also 7.
        ' An unknown name gives 0 from both lookups.
        If parentLibraryID = 0 Then
            Return GetLibraryID(libraryName)
        Else
            Return parentLibraryID
        End If
    End Function
    ''' <summary>
    ''' Runs the same query as the name overload of GetParentLibraryID. Any non-zero ParentLibraryID
    ''' means a child; 0, NULL, a missing name and a failed query all read as not a child.
    ''' </summary>
    Public Function IsChildLibrary(ByVal libraryName As String) As Boolean
        Dim sqlstr As String = ""
        sqlstr = "Select ParentLibraryID from LibraryDetails Where LibraryName = " & AddQuotes(libraryName)
        Dim parentLibraryID As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        If parentLibraryID = 0 Then
            'Not childLibrary
            Return False
        Else 'Child library
            Return True
        End If
    End Function

    Public Function GetLibraryID(ByVal libraryName As String) As Integer
        Dim sqlstr As String = ""
        sqlstr = "Select ID from LibraryDetails Where LibraryName = " & AddQuotes(libraryName)
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetPropDataTypeID(ByVal propDataType As String) As Integer
        Dim sqlstr As String = ""
        ' Text values pass through EscapeSqlText before being placed between single quotes, so a
        ' type name containing an apostrophe still forms one literal.
        sqlstr = "SELECT PropertyTypeID From PropertyDataType Where PropertyType = '" & EscapeSqlText(propDataType) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetApplicationID(ByVal application As String) As Integer
        Dim sqlstr As String = ""
        sqlstr = "Select ApplicationID From Applications where Application = '" & EscapeSqlText(application) & "'"
        Dim appid = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        ' A name with no row, or an ID of 0 or below, falls back to ApplicationID 1, so this
        ' method never returns a value below 1.
        If appid > 0 Then
            Return appid
        End If
        Return 1
    End Function
    Public Function GetApplicationName(ByVal applicationId As Integer) As String
        Dim sqlstr As String = ""
        sqlstr = "Select Application From Applications where ApplicationID = " & applicationId & ""
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function

    ''' <summary>
    ''' The helper's Boolean is widened to Integer by VB's rules. An evaluation library therefore
    ''' returns -1 rather than 1, and anything else, including an unknown name, returns 0.
    ''' </summary>
    Public Function IsEvalLibrary(ByVal libraryName As String) As Integer
        Dim sqlstr As String = ""
        sqlstr = "Select IsEvalVersion from LibraryDetails Where LibraryName = " & AddQuotes(libraryName)
        Return GetBooleanValueUsingCommandExecuteScalar(sqlstr)
    End Function
    ''' <summary>
    ''' Any count above zero is True, including duplicate names. A failed query reads as 0 and so as
    ''' False.
    ''' </summary>
    Public Function isLibraryExist(ByVal LibraryName As String) As Boolean
        Dim sqlstr As String = ""
        sqlstr = "Select Count(*) from LibraryDetails where LibraryName=" & AddQuotes(LibraryName)
        Dim Result = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        If Result = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside '...' in SQL text; for example, Men's
    ''' becomes Men''s. Nothing is returned unchanged, and VB string concatenation then treats it as
    ''' empty text.
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Doubles every closing bracket so the value can be used inside a [bracketed] SQL Server
    ''' identifier; for example, Lib]A becomes [Lib]]A]. The opening bracket needs no change.
    ''' </summary>
    Private Function EscapeSqlName(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("]", "]]")
    End Function
    ''' <summary>
    ''' Convert.ToInt32 maps Nothing (a failed query or no row) to 0, and a NULL column throws and
    ''' is caught as 0. So 0 stands for missing, NULL, failure and a real zero alike. Fractions are
    ''' rounded to even, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Private Function GetIntegerValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Integer
        Dim value = GetValueUsingCommandExecuteScalar(sqlCommandText)
        Try
            Return Convert.ToInt32(value)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' A missing row or failed query (Nothing) becomes an empty string. A NULL column comes back as
    ''' DBNull, whose ToString is also empty, so callers cannot tell the two cases apart.
    ''' </summary>
    Private Function GetStringValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As String
        Dim value = GetValueUsingCommandExecuteScalar(sqlCommandText)
        If value Is Nothing Then
            Return String.Empty
        Else
            Return value.ToString
        End If
    End Function
    ''' <summary>
    ''' Returns a two-element array in every case: the first two columns of the first row, or two
    ''' empty strings when the reader helper returns Nothing.
    ''' </summary>
    Private Function GetStringArrValuesUsingCommandReader(ByVal sqlCommandText As String) As String()
        Dim arrValue(1) As String
        arrValue = GetValueUsingCommandReader(sqlCommandText)
        If arrValue Is Nothing Then
            Return {String.Empty, String.Empty}
        Else
            Return arrValue
        End If
    End Function

    ''' <summary>
    ''' Nothing gives False, and a NULL column throws inside Convert and is caught as False. Numbers
    ''' convert as non-zero equals True, so both -1 and 1 read as True.
    ''' </summary>
    Private Function GetBooleanValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Boolean
        Dim value = GetValueUsingCommandExecuteScalar(sqlCommandText)
        Try
            Return Convert.ToBoolean(value)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The root of the scalar helpers. Any exception, not only OleDbException, becomes Nothing.
    ''' ExecuteScalar itself also returns Nothing when the query yields no rows.
    ''' </summary>
    Private Function GetValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Object
        Dim com As System.Data.OleDb.OleDbCommand
        Try
            com = New OleDbCommand(sqlCommandText, oConn)
            Return com.ExecuteScalar
        Catch ex As Exception
            Return Nothing

        Finally
            com = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the first row only and needs at least two columns. CStr on a NULL column throws, as
    ''' does reading Item when Read found no row; both cases end in Nothing. The Finally closes the
    ''' reader, so oConn is free for the next command even after a failure.
    ''' </summary>
    Private Function GetValueUsingCommandReader(ByVal sqlCommandText As String) As String()
        Dim com As System.Data.OleDb.OleDbCommand
        Dim dataReader As OleDbDataReader
        Dim arrValue(1) As String
        Try
            com = New OleDbCommand(sqlCommandText, oConn)
            dataReader = com.ExecuteReader
            dataReader.Read()
            arrValue(0) = CStr(dataReader.Item(0))
            arrValue(1) = CStr(dataReader.Item(1))
            Return arrValue
        Catch ex As Exception
            Return Nothing
        Finally
            If dataReader IsNot Nothing Then
                dataReader.Close()
            End If
            com = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes every unit link of the category in one statement. LinkedUnints below adds one link
    ''' per call, so replacing a category's links takes this delete followed by one insert per unit.
    ''' </summary>
    Public Function DeleteLinkedUnints(ByVal CategoryID As Integer) As Object
        Dim sqlstr As String = "Delete From Units where CategoryID=" & CategoryID
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function
    Public Function LinkedUnints(ByVal UnitID As Integer, ByVal CategoryID As Integer) As Object
        Dim sqlstr As String = "Insert Into Units(UnitID,CategoryID) Values(" & UnitID & "," & CategoryID & ")"
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function

    Public Function GetUnitsByCategoryID(ByVal CategoryID As Integer) As DataTable
        ' Comma join between Unit and the Units link table. Each unit linked to the category gives
        ' one row with its display name, internal name and precision.
        Dim sqlstr As String = "SELECT U.unit,U.InternalName,U.UnitPrecision from Unit as U,Units as Us where Us.UnitID=U.UnitID and Us.CategoryID = " & CategoryID
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "Units")
    End Function
    Public Function GetUnitCategories() As DataTable
        Dim sqlstr As String = "SELECT UnitCategoryID, UnitCategory, InternalName From UnitCategory order by UnitCategory"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitCategory")
    End Function
    Public Function GetUnitsCategories() As DataTable
        Dim sqlstr As String = "SELECT UnitCategoryID, UnitCategory From UnitCategory order by UnitCategory"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitCategory")
    End Function
    ''' <summary>
    ''' UnitType picks which default-unit column of UnitCategory to join on, and any value other
    ''' than Imperial is treated as metric. The result has one row per category whose default unit
    ''' exists in Unit.
    ''' </summary>
    Public Function GetUnitCategories(ByVal UnitType As EnumUnitType) As DataTable
        Dim sqlstr As String = "SELECT  UnitCategory, unit"
        sqlstr = sqlstr & " FROM Unit, Unitcategory "
        If UnitType = EnumUnitType.Imperial Then
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDImperial "
        Else
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDMetric "
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitCategory")
    End Function
    ''' <summary>
    ''' Matches on the category's InternalName, while GetDefaultUnit below matches the displayed
    ''' UnitCategory name. Both return an empty string when nothing matches.
    ''' </summary>
    Public Function GetDefaultUnitByCatInternalName(ByVal categoryName As String, ByVal UnitType As EnumUnitType) As String
        Dim sqlstr As String = "SELECT unit"
        sqlstr = sqlstr & " FROM Unit,  Unitcategory "
        If UnitType = EnumUnitType.Imperial Then
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDImperial and  UnitCategory.InternalName = " & AddQuotes(categoryName)
        Else
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDMetric and  UnitCategory.InternalName = " & AddQuotes(categoryName)
        End If
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetDefaultUnit(ByVal categoryName As String, ByVal UnitType As EnumUnitType) As String
        Dim sqlstr As String = "SELECT unit"
        sqlstr = sqlstr & " FROM Unit,  Unitcategory "
        If UnitType = EnumUnitType.Imperial Then
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDImperial and  UnitCategory.UnitCategory = " & AddQuotes(categoryName)
        Else
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDMetric and  UnitCategory.UnitCategory = " & AddQuotes(categoryName)
        End If
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function

    Public Function GetDefaultUnitNew(ByVal UnitType As EnumUnitType, ByVal CategoryID As Integer) As DataTable
        Dim sqlstr As String = "SELECT unit , UnitCategory"
        sqlstr = sqlstr & " FROM Unit,  Unitcategory "
        If UnitType = EnumUnitType.Imperial Then
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDImperial and  UnitCategory.UnitCategoryID = " & CategoryID
        Else
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDMetric and  UnitCategory.UnitCategoryID = " & CategoryID
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "uni")
    End Function

    ''' <summary>
    ''' Reads the first UnitSetting row. SetCurrentUnit stores 1 for Imperial and 0 otherwise. Any
    ''' value here that is not Imperial is treated as Metric, including the 0 from a missing row or
    ''' a failed query.
    ''' </summary>
    Public Function GetCurrentDataUnitType() As EnumUnitType
        Dim sqlstr As String = "Select CurrentUnitType From UnitSetting"
        Dim unitType As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        If unitType = EnumUnitType.Imperial Then
            Return EnumUnitType.Imperial
        Else
            Return EnumUnitType.Metric
        End If
    End Function
    ''' <summary>
    ''' The argument is looked up as a unit category name through GetUnitCategoryID. With no match,
    ''' Return Nothing in a Boolean function yields False, the same result as a category whose
    ''' IsUserData is off.
    ''' </summary>
    Public Function IsUserDefinedUnit(ByVal UnitName As String) As Boolean
        Dim catId As Integer = GetUnitCategoryID(UnitName)
        If catId > 0 Then
            Dim sqlstr As String = "Select IsUserData from UnitCategory where UnitCategoryID = " & catId
            Return GetBooleanValueUsingCommandExecuteScalar(sqlstr)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetUnitStr(ByVal unitID As Integer) As String
        Dim sqlstr As String = "SELECT Unit From Unit Where UnitID = " & unitID
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitDisplayName(ByVal InternalName As String) As String
        Dim sqlstr As String = "SELECT Unit From Unit Where InternalName = '" & EscapeSqlText(InternalName) & "' "
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitConversionFactor(ByVal FromUnitID As Integer, ByVal ToUnitID As Integer) As Double
        Dim sqlstr As String = "SELECT MultiplicationFactor From UnitConversion Where FromUnitID = " & FromUnitID & " and ToUnitID = " & ToUnitID
        ' For a missing pair, ExecuteScalar's Nothing converts to 0.0 on assignment, and any
        ' factor that is not positive falls back to 1. So no row gives 1, a stored 2.5 gives 2.5,
        ' and a stored 0 gives 1.
        Dim ConversionFactor As Double = GetValueUsingCommandExecuteScalar(sqlstr)
        If ConversionFactor > 0 Then
            Return ConversionFactor
        End If
        Return 1
    End Function

    Public Function GetDatabaseUnitUsed(ByVal categoryID As Integer, ByVal UnitType As EnumUnitType) As String
        Dim sqlstr As String = "SELECT unit"
        sqlstr = sqlstr & " FROM Unit, UnitCategory "
        If UnitType = EnumUnitType.Imperial Then
            sqlstr = sqlstr & " Where Unit.UnitId = UnitCategory.UnitIDImperial and UnitCategory.UnitCategoryID = " & categoryID
        Else
            sqlstr = sqlstr & " Where Unit.UnitId = UnitCategory.UnitIDMetric and UnitCategory.UnitCategoryID = " & categoryID
        End If
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    ''' <summary>
    ''' Runs the same query as GetDatabaseUnitUsed above. Both return the display name of the
    ''' category's default unit for the chosen system.
    ''' </summary>
    Public Function GetDefaultUnit(ByVal categoryID As Integer, ByVal UnitType As EnumUnitType) As String
        Dim sqlstr As String = "SELECT unit"
        sqlstr = sqlstr & " FROM Unit, UnitCategory "
        If UnitType = EnumUnitType.Imperial Then
            sqlstr = sqlstr & " Where Unit.UnitId = UnitCategory.UnitIDImperial and UnitCategory.UnitCategoryID = " & categoryID
        Else
            sqlstr = sqlstr & " Where Unit.UnitId = UnitCategory.UnitIDMetric and UnitCategory.UnitCategoryID = " & categoryID
        End If
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    ''' <summary>
    ''' Returns the raw default unit ID rather than its name. A result of 0 covers an unknown
    ''' category, an unset default and a failed query.
    ''' </summary>
    Public Function GetDefaultUnitID(ByVal categoryID As Integer, ByVal UnitType As EnumUnitType) As Integer
        Dim sqlstr As String
        If UnitType = EnumUnitType.Imperial Then
            sqlstr = "SELECT  UnitIDImperial FROM UnitCategory  Where UnitCategoryID = " & categoryID & ""
        Else
            sqlstr = "SELECT  UnitIDMetric FROM UnitCategory  Where UnitCategoryID = " & categoryID & ""
        End If
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function

    Public Function GetUnitCategoryWithDefaultUnit(ByVal categoryID As Integer) As DataTable
        Dim sqlstr As String
        ' The comma join with UnitSetting repeats the category row once per UnitSetting row,
        ' attaching the current unit system to it.
        sqlstr = "SELECT  * FROM UnitCategory,UnitSetting Where UnitCategoryID = " & categoryID & ""
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UntiCategory")

    End Function

    Public Function GetUnitCategoryID(ByVal CategoryName As String) As Integer
        ' Matches the displayed category name; GetUnitCategoryIDByInterName below matches the
        ' internal key instead. Both give 0 when nothing matches.
        Dim sqlstr As String = "Select UnitCategoryID From UnitCategory where UnitCategory = '" & EscapeSqlText(CategoryName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitCategoryIDByInterName(ByVal InternalName As String) As Integer
        Dim sqlstr As String = "Select UnitCategoryID From UnitCategory where InternalName = '" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function

    Public Function GetUnitCategory(ByVal CategoryID As Integer) As String
        Dim sqlstr As String = "Select UnitCategory From UnitCategory where UnitCategoryID = " & CategoryID & ""
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitID(ByVal unitStr As String) As Integer
        Dim sqlstr As String = "SELECT UnitID From Unit Where Unit = '" & EscapeSqlText(unitStr) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitCatIDByUnitID(ByVal UnitID As Integer) As Integer
        ' When a unit is linked to several categories, the CategoryID of the first row the query
        ' yields is returned.
        Dim sqlstr As String = "SELECT CategoryID From Units Where UnitID = " & UnitID & ""
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitInternalName(ByVal unitStr As String) As String
        Dim sqlstr As String = "SELECT InternalName From Unit Where Unit = '" & EscapeSqlText(unitStr) & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function

    Public Function GetUnitInternalName(ByVal unitID As Integer) As String
        Dim sqlstr As String = "SELECT InternalName From Unit Where UnitID = " & unitID & ""
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitIDByInternalName(ByVal InternalName As String) As Integer
        Dim sqlstr As String = "SELECT UnitID From Unit Where InternalName = '" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitPrecision(ByVal Unit As String) As Integer
        Dim sqlstr As String = "Select UnitPrecision From Unit where Unit = '" & EscapeSqlText(Unit) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function

    Public Function GetUnitPrecision(ByVal UnitID As Integer) As Integer
        Dim sqlstr As String = "Select UnitPrecision From Unit where UnitID = " & UnitID & ""
        Dim precision As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        ' Negative precisions are clamped to 0, so -2 becomes 0; an unknown ID also gives 0. The
        ' name overload above does no clamping.
        If precision < 0 Then
            precision = 0
        End If
        Return precision
    End Function

    Public Function GetUnitPrecision(ByVal CategoryID As Integer, ByVal unittype As String) As Integer
        Dim sqlstr As String = "Select UnitPrecision From Unit"
        ' unittype is a string compared numerically with 1. "1" picks the category's imperial
        ' default unit, and other numbers pick the metric one. The subquery returns that unit's
        ' ID, and a category with no row gives 0.
        If unittype = 1 Then
            sqlstr = sqlstr & " where UnitID = (SELECT UnitCategory.UnitIDImperial"
        Else
            sqlstr = sqlstr & " where UnitID = (SELECT UnitCategory.UnitIDMetric"
        End If
        sqlstr = sqlstr & " FROM UnitCategory Where UnitCategoryID = " & CategoryID & ")"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function
    ''' <summary>
    ''' Decides between UPDATE and INSERT in UpdateUnitConversionFactor. A failed count reads as 0,
    ''' which leads to an INSERT.
    ''' </summary>
    Private Function isUnitConversioFactorExists(ByVal FromUnitID As Integer, ByVal ToUnitID As Integer) As Boolean
        Dim sqlstr As String = "Select Count(*) From UnitConversion where FromUnitID = " & FromUnitID & " and ToUnitID = " & ToUnitID
        Dim returnValue As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        If returnValue = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function isUnitExists(ByVal unitName As String) As Boolean
        Dim sqlstr As String = "Select Count(*) From Unit where Unit = '" & EscapeSqlText(unitName) & "' "
        Dim returnValue As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        If returnValue = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function isUnitCategoryExists(ByVal categoryName As String) As Boolean
        Dim sqlstr As String = "Select Count(*) From UnitCategory where UnitCategory = '" & EscapeSqlText(categoryName) & "' "
        Dim returnValue As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        If returnValue = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function isUnitCategoryExists(ByVal CategoryID As Integer) As Boolean
        Dim sqlstr As String = "Select Count(*) From UnitCategory where UnitCategoryID = " & CategoryID
        Dim returnValue As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlstr)
        If returnValue = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function SetEvalLibrary(ByVal LibraryName As String, ByVal IsEvalLibrary As Boolean) As Boolean
        ' VB concatenates the Boolean as the text True or False, and that word becomes part of the
        ' SQL statement.
        Dim sqlstr As String = "Update LibraryDetails Set IsEvalVersion  = " & IsEvalLibrary & " Where LibraryName = '" & EscapeSqlText(LibraryName) & "'"
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function



    ''' <summary>
    ''' The rename is refused when newCatName already exists, which includes renaming a category to
    ''' its own name. Otherwise every row carrying oldCatName is renamed. A name that matches no row
    ''' still commits and returns True.
    ''' </summary>
    Public Function UpdateCategoryName(ByVal oldCatName As String, ByVal newCatName As String) As Boolean
        If Not isUnitCategoryExists(newCatName) Then
            Dim sqlstr As String = "Update UnitCategory Set UnitCategory ='" & EscapeSqlText(newCatName) & "' Where UnitCategory ='" & EscapeSqlText(oldCatName) & "'"
            Return TransactedCommandExicuteNonQuery(sqlstr)
        Else
            Return False
        End If
    End Function
    Public Function UpdateUnit(ByVal oldUnitName As String, ByVal newUnitName As String, ByVal precisionValue As Integer) As Boolean
        ' The rename is allowed when the new name is unused, or when it equals the old name after
        ' trimming and upper-casing. That lets 'mm' to 'MM', or an unchanged name, update just the
        ' precision, which is written in the same statement.
        If Not isUnitExists(newUnitName) Or newUnitName.Trim.ToUpper = oldUnitName.Trim.ToUpper Then
            Dim sqlstr As String = "Update Unit Set Unit ='" & EscapeSqlText(newUnitName) & "',UnitPrecision = " & precisionValue & " Where Unit ='" & EscapeSqlText(oldUnitName) & "'"
            Return TransactedCommandExicuteNonQuery(sqlstr)
        Else
            Return False
        End If
    End Function
    Public Function UpdateUnitNameAndPrecision(ByVal UnitInternalName As String, ByVal oUnitName As String, ByVal precisionValue As Integer) As Boolean
        ' Keys on the unit's internal name rather than its display name. Unlike UpdateUnit, this
        ' method makes no uniqueness check on the new display name.
        Dim sqlstr As String = "Update Unit Set Unit = '" & EscapeSqlText(oUnitName) & "' ,UnitPrecision = " & precisionValue & " Where internalname ='" & EscapeSqlText(UnitInternalName) & "'"
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function
    ''' <summary>
    ''' Writes 1 for Imperial and 0 for anything else to every UnitSetting row;
    ''' GetCurrentDataUnitType reads the value back.
    ''' </summary>
    Public Function SetCurrentUnit(ByVal unitType As EnumUnitType) As Boolean
        Dim sqlstr As String
        If unitType = EnumUnitType.Imperial Then
            sqlstr = "Update UnitSetting Set CurrentUnitType  = 1 "
        Else
            sqlstr = "Update UnitSetting Set CurrentUnitType  = 0 "
        End If
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function
    Public Function UpdateUnitConversionFactor(ByVal FromUnitID As Integer, ByVal ToUnitID As Integer, ByVal ConversionFactor As Double) As Boolean
        Dim sqlstr As String
        ' This is an upsert: the existence check and the write run as separate statements. The
        ' factor is formatted with the invariant culture so the decimal separator is a dot. Under
        ' a culture that writes 2,5, the comma would otherwise split the value into two SQL
        ' tokens.
        If isUnitConversioFactorExists(FromUnitID, ToUnitID) Then
            sqlstr = "Update UnitConversion set MultiplicationFactor = " & ConversionFactor.ToString(Globalization.CultureInfo.InvariantCulture) & " Where FromUnitID = " & FromUnitID & " and ToUnitID = " & ToUnitID
            Return TransactedCommandExicuteNonQuery(sqlstr)
        Else
            sqlstr = "Insert Into UnitConversion(FromUnitID,ToUnitID,MultiplicationFactor) Values(" & FromUnitID & "," & ToUnitID & "," & ConversionFactor.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            Return TransactedCommandExicuteNonQuery(sqlstr)
        End If
    End Function
    Public Function SetDefaultLibrary(ByVal defaultLib As String, ByVal value As Integer) As Boolean
        Dim result As Boolean = False
        ' value is spliced as a number into IsDefaultData. Only the named library changes, and
        ' other libraries keep their flag.
        Dim sqlstr As String = "Update LibraryDetails set isdefaultdata=" & value & " where LibraryName='" & EscapeSqlText(defaultLib) & "'"
        result = TransactedCommandExicuteNonQuery(sqlstr)

        Return result
    End Function
    Public Function SetDefaultUnit(ByVal categoryID As Integer, ByVal ImpUnitID As Integer, ByVal MetricUnitID As Integer) As Boolean
        ' Writes both default unit IDs in one statement. The IDs are not checked against the Unit
        ' table.
        Dim sqlstr As String = "Update UnitCategory Set UnitIdMetric = " & MetricUnitID & ", UnitIdImperial = " & ImpUnitID & " Where  UnitcategoryID =" & categoryID
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function
    Public Function DeleteUnitCategory(ByVal catgoryName As String) As Boolean
        ' Deletes only the category row; its links in the Units table remain.
        Dim sqlstr As String = "Delete From UnitCategory Where UnitCategory ='" & EscapeSqlText(catgoryName) & "' "
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function
    Public Function InsertUnitCategory(ByVal catgoryName As String, ByVal InternalName As String, ByVal ImperialUnitID As Integer, ByVal MetricUnitID As Integer, ByVal IsUserData As Boolean) As Boolean
        If Not isUnitCategoryExists(catgoryName) Then
            ' Returns False without writing when the category name is already present. CInt(True)
            ' is -1 and CInt(False) is 0 in VB, so IsUserData is stored as -1 or 0.
            Dim sqlstr As String = "Insert Into UnitCategory(UnitCategory, InternalName,UnitIDMetric, UnitIDImperial,IsUserData) Values('" & EscapeSqlText(catgoryName) & "','" & EscapeSqlText(InternalName) & "'," & MetricUnitID & "," & ImperialUnitID & "," & CInt(IsUserData) & ")"
            Return TransactedCommandExicuteNonQuery(sqlstr)
        Else
            Return False
        End If
    End Function
    Public Function IsUerCategory(ByVal catgoryName As String) As Boolean
        Dim sqlstr As String = "Select IsUserData From UnitCategory where UnitCategory = '" & EscapeSqlText(catgoryName) & "' "
        Return GetBooleanValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function InsertUnit(ByVal unitName As String, ByVal precisionValue As Integer) As Boolean
        If Not isUnitExists(unitName) Then
            ' Only the name and precision are written; InternalName and Description stay unset on
            ' the new row.
            Dim sqlstr As String = "Insert Into Unit(Unit,UnitPrecision) Values('" & EscapeSqlText(unitName) & "'," & precisionValue & ")"
            Return TransactedCommandExicuteNonQuery(sqlstr)
        Else
            Return False
        End If
    End Function
    Public Function UpdateLibrary(ByVal LibraryName As String, ByVal NewLibraryName As String, ByVal LibraryDatabaseName As String, ByVal SymbolLibraryPath As String) As Boolean
        Dim sqlstr As String = "Update LibraryDetails Set LibraryName ='" & EscapeSqlText(NewLibraryName) & "', DatabaseName ='" & EscapeSqlText(LibraryDatabaseName) & "', SymbolLibraryPath ='" & EscapeSqlText(SymbolLibraryPath) & "' Where LibraryName ='" & EscapeSqlText(LibraryName) & "'"
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function

    Public Function AddLibrary(ByVal LibraryName As String, ByVal LibraryDatabaseName As String, ByVal SymbolLibraryPath As String, ByVal IsUserData As Integer, ByVal IsDefaultData As Integer, ByVal ParentLibraryID As Integer) As Boolean
        Dim sqlstr As String
        ' With a parent ID above 0, the ParentLibraryID column is included. Otherwise the column
        ' is left out of the INSERT and its database default applies, which GetParentLibraryID
        ' reads as top-level when it is 0 or NULL.
        If ParentLibraryID > 0 Then
            sqlstr = "Insert Into LibraryDetails (LibraryName, DatabaseName, SymbolLibraryPath, IsUserData, IsDefaultData, ParentLibraryID) "
            sqlstr = sqlstr & " Values (" & AddQuotes(LibraryName) & ", " & AddQuotes(LibraryDatabaseName) & ", " & AddQuotes(SymbolLibraryPath) & ", " & IsUserData & ", " & IsDefaultData & ", " & ParentLibraryID & " )"
        Else
            sqlstr = "Insert Into LibraryDetails (LibraryName, DatabaseName, SymbolLibraryPath, IsUserData, IsDefaultData) "
            sqlstr = sqlstr & " Values (" & AddQuotes(LibraryName) & ", " & AddQuotes(LibraryDatabaseName) & ", " & AddQuotes(SymbolLibraryPath) & ", " & IsUserData & ", " & IsDefaultData & " )"
        End If

        Return TransactedCommandExicuteNonQuery(sqlstr)

    End Function

    Public Function DeleteLibrary(ByVal LibraryName As String) As Boolean
        ' Resolves the name to an ID first and returns False without running a statement when the
        ' name is unknown. Only the matching LibraryDetails row is deleted, and child rows
        ' pointing at its ID keep their ParentLibraryID.
        Dim libID As Integer = GetLibraryID(LibraryName)
        If libID = 0 Then
            Return False
        Else
            Dim sqlstr As String = "delete from LibraryDetails where ID= " & libID & ""
            Return TransactedCommandExicuteNonQuery(sqlstr)
        End If
    End Function
    ''' <summary>
    ''' LibraryId arrives as a string and is appended as it is, so it must already hold a numeric
    ''' ID.
    ''' </summary>
    Public Function EditLibrary(ByVal LibraryId As String, ByVal LibraryName As String) As Boolean
        Dim sqlstr As String

        sqlstr = "Update LibraryDetails Set "
        sqlstr = sqlstr & " LibraryName=" & AddQuotes(LibraryName)
        sqlstr = sqlstr & ", SymbolLibraryPath=" & AddQuotes(LibraryName)
        sqlstr = sqlstr & " where ID=" & LibraryId


        Return TransactedCommandExicuteNonQuery(sqlstr)

    End Function
    Public Function UpdateSortKey(ByVal connTypeID As Integer, ByVal PropertyID As Integer, ByVal sortKey As Integer) As Boolean
        Dim sqlstr As String = "Update LinkConnectionProperty Set SortKey=" & sortKey & " Where ConnectionTypeId =" & connTypeID & " and PropertyID = " & PropertyID
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function
    Private Function TransactedCommandExicuteNonQuery22(ByVal sqlCommandText As String) As Boolean
        Dim com As System.Data.OleDb.OleDbCommand
        Dim oledbtrans As OleDb.OleDbTransaction = Nothing
        Try
            oledbtrans = oConn.BeginTransaction
            com = New OleDbCommand(sqlCommandText, oConn)
            MsgBox(1)
            com.Transaction = oledbtrans
            MsgBox(2)
            com.ExecuteNonQuery()
            MsgBox(3)
            oledbtrans.Commit()
            MsgBox(4)
            Return True
        Catch ex As OleDb.OleDbException
            MsgBox(ex.Message)
            oledbtrans.Rollback()
            Return False
        Finally
            oledbtrans.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs without a transaction, which SQL Server requires for CREATE DATABASE, DROP DATABASE and
    ''' ALTER DATABASE. The boxed result is False only for an OleDbException; other exceptions
    ''' propagate.
    ''' </summary>
    Private Function CommandExicuteNonQueryForCreate(ByVal sqlCommandText As String) As Object
        Try
            Dim com As New OleDbCommand(sqlCommandText, oConn)
            com.ExecuteNonQuery()
            Return True
        Catch ex As OleDb.OleDbException
            Return False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Each call begins and commits its own transaction, so a run of calls is not atomic. When a
    ''' later statement fails, the earlier ones stay committed. A failed BeginTransaction and an
    ''' OleDbException are turned into False; other exceptions reach the caller.
    ''' </summary>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String) As Boolean
        Dim com As System.Data.OleDb.OleDbCommand
        Dim oledbtrans As OleDb.OleDbTransaction = Nothing
        Try
            oledbtrans = oConn.BeginTransaction
        Catch ex As Exception
            Return False
        End Try
        Try
            com = New OleDbCommand(sqlCommandText, oConn)
            com.Transaction = oledbtrans
            com.ExecuteNonQuery()
            oledbtrans.Commit()
            Return True
        Catch ex As OleDb.OleDbException
            oledbtrans.Rollback()
            Return False
        Finally
            oledbtrans.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs inside a transaction the caller has already begun. The caller chooses between Commit
    ''' and Rollback from the returned flag, as AddBaseLibraryField does.
    ''' </summary>
    Private Function CommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal oledbtrans As OleDb.OleDbTransaction) As Boolean
        Dim com As System.Data.OleDb.OleDbCommand
        Try
            com = New OleDbCommand(sqlCommandText, oConn)
            com.Transaction = oledbtrans
            com.ExecuteNonQuery()
            Return True
        Catch ex As OleDb.OleDbException
            Return False
        End Try
    End Function
    Public Shared Sub Log(ByVal str As String)
        Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns column 0 of GetApplications (the Application name) in ApplicationID order. The
    ''' result is Nothing when the query fails, throws or returns no rows, so callers must check for
    ''' Nothing rather than an empty array.
    ''' </summary>
    Public Function GetApplicationList() As String()
        Dim dt As DataTable = Nothing
        Try
            dt = GetApplications()
        Catch ex As Exception

        End Try
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                Dim apps(dt.Rows.Count - 1) As String
                For i As Integer = 0 To dt.Rows.Count - 1
                    apps(i) = dt.Rows(i)(0)
                Next
                Return apps
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function AddBaseLibraryField() As Boolean

        Dim oledbtrans As OleDb.OleDbTransaction = Nothing
        Try
            oledbtrans = oConn.BeginTransaction
        Catch ex As Exception
            Return False
        End Try
        ' Adds ParentLibraryID inside an explicit transaction. If the column already exists, the
        ' ALTER fails, CommandExicuteNonQuery returns False and the transaction is rolled back, so
        ' the method returns False in that case too.
        Dim sqlstr As String = "ALTER table LibraryDetails ADD ParentLibraryID " & GetDataType("long") & ""
        Dim result As Boolean = CommandExicuteNonQuery(sqlstr, oledbtrans)
        If result = False Then
            oledbtrans.Rollback()
            oledbtrans.Dispose()
            Return False
        Else
            oledbtrans.Commit()
            oledbtrans.Dispose()
            Return True
        End If
    End Function
    Public Function CreateNewTableUnits() As Boolean
        Dim sqlstr As String
        Dim command As New OleDbCommand
        Dim rest(3) As String
        rest(2) = "Units"
        ' Restriction index 2 of the OleDb Tables schema is the table name, so the result has a
        ' row only when a table named Units exists, and the CREATE runs only when it does not.
        ' Errors from CREATE propagate; otherwise True is returned.
        Dim schema As DataTable = oConn.GetSchema("Tables", rest)
        If schema.Rows.Count = 0 Then
            sqlstr = "CREATE TABLE Units(UnitID " & GetDataType("Number") & " , CategoryID " & GetDataType("Number") & ")"
            command = New OleDbCommand(sqlstr, oConn)
            command.ExecuteNonQuery()
        End If
        rest = Nothing
        command.Dispose()
        command = Nothing
        schema.Dispose()
        schema = Nothing
        Return True
    End Function

    Public Function AddColumnsToUnitCategory() As Boolean
        Dim sqlstr As String = "Select TOP 1 * from UnitCategory"
        Dim dt As New DataTable

        Dim Dadp As New OleDbDataAdapter(sqlstr, oConn)
        ' TOP 1 keeps the fill small. The adapter adds the table's columns to dt even when no row
        ' comes back, so the IndexOf checks below also work on an empty table.
        Dadp.Fill(dt)
        Dim Columnindex As Integer = dt.Columns.IndexOf("InternalName")
        Dim command As New OleDbCommand

        If Columnindex = -1 Then
            sqlstr = "ALTER TABLE UnitCategory ADD InternalName " & GetDataType("TEXT(100)")
            command = New OleDbCommand(sqlstr, oConn)
            command.ExecuteNonQuery()
        End If

        Columnindex = dt.Columns.IndexOf("IsUserData")
        command = New OleDbCommand
        If Columnindex = -1 Then
            Dim rest(3) As String
            rest(2) = "UnitCategory"
            dt = oConn.GetSchema("Tables", rest)
            sqlstr = "ALTER TABLE UnitCategory ADD IsUserData " & GetDataType("YESNO") & ""
            command = New OleDbCommand(sqlstr, oConn)
            command.ExecuteNonQuery()
            ' The DAO step opens the file named by datapath, which is set only on the Access path.
            ' It opens the file after the ALTER, so the TableDefs include the new field, appends a
            ' DisplayControl property to IsUserData, and then closes the file.
            Dim dbEngine As DAO.DBEngine = New DAO.DBEngine()
            Dim db As DAO.Database = dbEngine.Workspaces(0).OpenDatabase(datapath)
            Dim fld As DAO.Field = db.TableDefs("UnitCategory").Fields("IsUserData")
            Dim prp As DAO.Property = fld.CreateProperty("DisplayControl", DAO.DataTypeEnum.dbInteger, 106)
            fld.Properties.Append(prp)
            db.Close()

        End If
        Dadp.Dispose()
        Dadp = Nothing
        dt.Dispose()
        dt = Nothing
        Return True
    End Function
    Public Function InsertValuesInUnitCategory(ByVal UnitCategory As String, ByVal EquivalentUCategory As String) As Boolean
        Dim dt As New DataSet
        Dim sqlstr As String
        Dim command As New OleDbCommand
        ' Tables(1) is the second table that ReadXml builds from the file. ToTable keeps only the
        ' listed columns in that order, so Item(1) is InternalName and Item(2) is UnitCategory.
        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\UnitCategory.xml")

        Dim dv As New DataView(dt.Tables(1))
        Dim dt1 As DataTable = dv.ToTable(False, "UnitCategoryID", "InternalName", "UnitCategory", "UnitIDMetric", "UnitIDImperial")
        For j As Integer = 0 To dt1.Rows.Count - 1
            ' Every XML row whose displayed category equals EquivalentUCategory copies its
            ' InternalName onto the local category named UnitCategory. With several matches, the
            ' last write wins.
            If dt1.Rows(j).Item(2) = EquivalentUCategory Then
                sqlstr = "Update UnitCategory Set InternalName = '" & EscapeSqlText(dt1.Rows(j).Item(1).ToString) & "' Where UnitCategory = '" & EscapeSqlText(UnitCategory) & "'"
                command = New OleDbCommand(sqlstr, oConn)
                command.ExecuteNonQuery()
            End If
        Next
        dt.Dispose()
        dt = Nothing
        dv.Dispose()
        dv = Nothing
        sqlstr = Nothing
        dt1.Dispose()
        dt1 = Nothing
        command.Dispose()
        command = Nothing
        Return True
    End Function
    Public Function InsertValuesForDublicateUnitCategory(ByVal UnitCategory As String, ByVal EquivalentUCategory As String) As Boolean
        Dim sqlstr As String
        Dim command As New OleDbCommand

        ' The internal name is the category name with its spaces removed, so 'Flow Rate' becomes
        ' 'FlowRate', and the row is marked as user data. The unit-link copy below looks up that
        ' derived name, so this update must run first.
        sqlstr = "Update UnitCategory Set InternalName = '" & EscapeSqlText(UnitCategory.Replace(" ", "")) & "' , IsUserData = " & GetBooleanValue(True) & " Where UnitCategory = '" & EscapeSqlText(UnitCategory) & "'"
        command = New OleDbCommand(sqlstr, oConn)
        command.ExecuteNonQuery()


        ' EquivalentUCategory is passed on as oEqUnitCat, which the callee compares with the XML
        ' InternalName column, so callers supply the XML category's internal name here.
        InsertValuesInUnitsTableforDublicateCategory(UnitCategory.Replace(" ", ""), EquivalentUCategory)

        sqlstr = Nothing
        command.Dispose()
        command = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Merges every category from UnitCategory.xml into the database. XML unit IDs follow
    ''' Unit.xml's numbering, so each is translated to an internal name there and then to the local
    ''' UnitID. For example, XML metric ID 3 with internal name X becomes whatever ID the local row
    ''' X has, say 12.
    ''' </summary>
    Public Function InsertValuesInUnitCategory() As Boolean
        Dim dt As New DataSet
        Dim dtUnit As New DataSet
        Dim sqlstr As String
        Dim CountCat As Integer
        Dim command As New OleDbCommand
        Dim UnitID1, UnitID2 As Integer
        Dim UnitInternalName1, UnitInternalName2 As String
        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\UnitCategory.xml")
        dtUnit.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Unit.xml")

        Dim dv_Unit As New DataView(dtUnit.Tables(1))
        Dim dv As New DataView(dt.Tables(1))
        Dim dt_Unit As DataTable = dv_Unit.ToTable(False, "UnitID", "InternalName")
        Dim dt1 As DataTable = dv.ToTable(False, "UnitCategoryID", "InternalName", "UnitCategory", "UnitIDMetric", "UnitIDImperial")

        For j As Integer = 0 To dt1.Rows.Count - 1

            ' A category counts as present when its upper-case name, lower-case name or internal
            ' name is found. A present category is updated in place; an absent one is inserted.
            sqlstr = "Select Count (*) From UnitCategory where UnitCategory = '" & EscapeSqlText(dt1.Rows(j).Item(2).ToString.ToUpper) & "' OR UnitCategory= '" & EscapeSqlText(dt1.Rows(j).Item(2).ToString.ToLower) & "' OR InternalName= '" & EscapeSqlText(dt1.Rows(j).Item(1).ToString) & "' "
            command = New OleDbCommand(sqlstr, oConn)
            CountCat = command.ExecuteScalar

            UnitID1 = dt1.Rows(j).Item(3)
            UnitID2 = dt1.Rows(j).Item(4)
            For i As Integer = 0 To dt_Unit.Rows.Count - 1

                If UnitID1 = dt_Unit.Rows(i).Item(0) Then
                    UnitInternalName1 = dt_Unit.Rows(i).Item(1)
                End If
                If UnitID2 = dt_Unit.Rows(i).Item(0) Then
                    UnitInternalName2 = dt_Unit.Rows(i).Item(1)
                End If

            Next

            ' The lookup by internal name returns Nothing when the unit is absent locally, and
            ' assigning that to the Integer gives 0.
            sqlstr = "Select UnitID From Unit Where InternalName= '" & EscapeSqlText(UnitInternalName1) & "'"
            command = New OleDbCommand(sqlstr, oConn)
            UnitID1 = command.ExecuteScalar
            sqlstr = "Select UnitID From Unit Where InternalName= '" & EscapeSqlText(UnitInternalName2) & "'"
            command = New OleDbCommand(sqlstr, oConn)
            UnitID2 = command.ExecuteScalar

            If CountCat = 0 Then
                sqlstr = "Insert into UnitCategory(InternalName,UnitCategory,UnitIDMetric,UnitIDImperial) Values('" & EscapeSqlText(dt1.Rows(j).Item(1).ToString) & "', '" & EscapeSqlText(dt1.Rows(j).Item(2).ToString) & "', '" & UnitID1 & "', '" & UnitID2 & "') "
                command = New OleDbCommand(sqlstr, oConn)
                command.ExecuteNonQuery()
            Else
                sqlstr = "Update UnitCategory Set InternalName = '" & EscapeSqlText(dt1.Rows(j).Item(1).ToString) & "', UnitIDMetric ='" & UnitID1 & "', UnitIDImperial=  '" & UnitID2 & "' Where UnitCategory = '" & EscapeSqlText(dt1.Rows(j).Item(2).ToString) & "' OR InternalName= '" & EscapeSqlText(dt1.Rows(j).Item(1).ToString) & "'"
                command = New OleDbCommand(sqlstr, oConn)
                command.ExecuteNonQuery()
            End If
        Next
        dt.Dispose()
        dt = Nothing
        dv.Dispose()
        dv = Nothing
        sqlstr = Nothing
        dt1.Dispose()
        dt1 = Nothing
        command.Dispose()
        command = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Returns the second table of UnitCategory.xml sorted by display name; nothing is written to
    ''' the database.
    ''' </summary>
    Public Function GetAllUnitCategoryFromXML() As DataTable
        Dim dt As New DataSet
        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\UnitCategory.xml")
        Dim dv As New DataView(dt.Tables(1))
        dv.Sort = "UnitCategory ASC"
        Dim dt_UnitCategory As DataTable = dv.ToTable
        Return dt_UnitCategory
    End Function
    Public Function AddColumnToTableUnit() As Boolean
        Dim sqlstr As String = "Select TOP 1 * from Unit"
        Dim dt As New DataTable
        Dim Dadp As New OleDbDataAdapter(sqlstr, oConn)
        Dadp.Fill(dt)
        Dim Columnindex As Integer = dt.Columns.IndexOf("Description")
        Dim command As New OleDbCommand

        ' Adds Description and InternalName to Unit only when the TOP 1 fill shows them missing,
        ' so the method can run repeatedly. It returns True unless an ALTER throws.
        If Columnindex = -1 Then
            sqlstr = "ALTER TABLE Unit ADD Description " & GetDataType("TEXT(100)") & ""
            command = New OleDbCommand(sqlstr, oConn)
            command.ExecuteNonQuery()
        End If

        Columnindex = dt.Columns.IndexOf("InternalName")

        If Columnindex = -1 Then
            sqlstr = "ALTER TABLE Unit ADD InternalName " & GetDataType("TEXT(100)") & ""
            command = New OleDbCommand(sqlstr, oConn)
            command.ExecuteNonQuery()
        End If

        command.Dispose()
        command = Nothing
        Dadp.Dispose()
        Dadp = Nothing
        dt.Dispose()
        dt = Nothing
        Return True
    End Function
    Public Function InsertValuesInTableUnit(ByVal Unit As String, ByVal EquivalentUnit As String) As Boolean
        Dim dt As New DataSet
        Dim sqlstr As String
        Dim command As New OleDbCommand
        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Unit.xml")

        Dim dv As New DataView(dt.Tables(1))
        Dim dt1 As DataTable = dv.ToTable(False, "UnitID", "Description", "InternalName", "Unit", "UnitPrecision")
        For j As Integer = 0 To dt1.Rows.Count - 1
            ' Copies Description and InternalName from each XML unit whose display name equals
            ' EquivalentUnit onto the local unit named Unit. The XML UnitID and precision are not
            ' used.
            If dt1.Rows(j).Item(3) = EquivalentUnit Then
                sqlstr = "Update Unit Set Description = '" & EscapeSqlText(dt1.Rows(j).Item(1).ToString) & "',  InternalName='" & EscapeSqlText(dt1.Rows(j).Item(2).ToString) & "' Where Unit = '" & EscapeSqlText(Unit) & "'"
                command = New OleDbCommand(sqlstr, oConn)
                command.ExecuteNonQuery()
            End If
        Next
        dt.Dispose()
        dt = Nothing
        dv.Dispose()
        dv = Nothing
        sqlstr = Nothing
        dt1.Dispose()
        dt1 = Nothing
        command.Dispose()
        command = Nothing
        Return True
    End Function
    Public Function InsertValuesInTableUnit() As Boolean
        Dim dt As New DataSet
        Dim sqlstr As String
        Dim CountUnit As Integer
        Dim command As New OleDbCommand

        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Unit.xml")

        Dim dv As New DataView(dt.Tables(1))
        Dim dt1 As DataTable = dv.ToTable(False, "UnitID", "Description", "InternalName", "Unit", "UnitPrecision")
        For j As Integer = 0 To dt1.Rows.Count - 1
            ' Each XML unit is looked up by its upper-case name, lower-case name or internal name.
            ' When none matches, it is inserted with its XML description, internal name, name and
            ' precision. The XML UnitID is not copied, so the database assigns its own ID.
            sqlstr = "Select Count (*) From Unit where Unit = '" & EscapeSqlText(dt1.Rows(j).Item(3).ToString.ToUpper) & " ' OR Unit= '" & EscapeSqlText(dt1.Rows(j).Item(3).ToString.ToLower) & "' OR InternalName= '" & EscapeSqlText(dt1.Rows(j).Item(2).ToString) & "'"
            command = New OleDbCommand(sqlstr, oConn)
            CountUnit = command.ExecuteScalar
            If CountUnit = 0 Then
                sqlstr = "Insert into Unit(Description,InternalName,Unit,UnitPrecision) Values('" & EscapeSqlText(dt1.Rows(j).Item(1).ToString) & "', '" & EscapeSqlText(dt1.Rows(j).Item(2).ToString) & "',  '" & EscapeSqlText(dt1.Rows(j).Item(3).ToString) & "', '" & EscapeSqlText(dt1.Rows(j).Item(4).ToString) & "') "
                command = New OleDbCommand(sqlstr, oConn)
                command.ExecuteNonQuery()
            Else
                sqlstr = "Select Count (*) From Unit where InternalName= '" & EscapeSqlText(dt1.Rows(j).Item(2).ToString) & "'"
                command = New OleDbCommand(sqlstr, oConn)
                CountUnit = command.ExecuteScalar
                ' A unit that matched only by name has no row carrying this internal name, so its
                ' Description and InternalName are filled in. When the internal name already
                ' exists, the row is left alone.
                If CountUnit = 0 Then
                    sqlstr = "Update Unit Set Description = '" & EscapeSqlText(dt1.Rows(j).Item(1).ToString) & "',  InternalName='" & EscapeSqlText(dt1.Rows(j).Item(2).ToString) & "' Where Unit = '" & EscapeSqlText(dt1.Rows(j).Item(3).ToString) & " ' OR InternalName= '" & EscapeSqlText(dt1.Rows(j).Item(2).ToString) & "'"
                    command = New OleDbCommand(sqlstr, oConn)
                    command.ExecuteNonQuery()
                End If
            End If
        Next
        dt.Dispose()
        dt = Nothing
        dv.Dispose()
        dv = Nothing
        sqlstr = Nothing
        dt1.Dispose()
        dt1 = Nothing
        command.Dispose()
        command = Nothing
        Return True
    End Function
    Public Function GetAllPreviousUnitsforMigration() As DataTable
        Dim sqlstr As String = "Select Unit, UnitID From Unit"
        Dim dt_unit As New DataTable
        Dim Dadp As New OleDbDataAdapter(sqlstr, oConn)
        Dadp.Fill(dt_unit)
        Return dt_unit
    End Function

    Public Function GetAllPreviousUnits() As DataTable
        Dim sqlstr As String = "Select Unit, UnitID,UnitPrecision,InternalName From Unit"
        Log(sqlstr)
        Dim dt_unit As New DataTable("Units")
        Dim Dadp As New OleDbDataAdapter(sqlstr, oConn)
        Dadp.Fill(dt_unit)
        Log(dt_unit.Rows.Count)
        Return dt_unit
    End Function
    ''' <summary>
    ''' Only reads. It returns True when ID is neither the metric nor the imperial default of any
    ''' category, counting the imperial column only when the metric count is 0. Nothing is deleted
    ''' here.
    ''' </summary>
    Public Function DeleteUnusedUnitsFromUserDatabase(ByVal ID As Integer) As Boolean
        Dim sqlStr As String = "Select Count (UnitIDMetric) From UnitCategory Where UnitIDMetric = " & ID & ""
        Dim command As New OleDbCommand(sqlStr, oConn)
        Dim Count As Integer = command.ExecuteScalar
        If Count = 0 Then
            sqlStr = "Select Count (UnitIDImperial) From UnitCategory Where UnitIDImperial = " & ID & ""
            command = New OleDbCommand(sqlStr, oConn)
            Count = command.ExecuteScalar
        End If
        If Count = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function AddColumnToTablePropertyDataType() As Boolean
        Dim sqlstr As String = "Select TOP 1 * from PropertyDataType"
        Dim dt As New DataTable
        Dim Dadp As New OleDbDataAdapter(sqlstr, oConn)
        Dadp.Fill(dt)
        Dim Columnindex As Integer = dt.Columns.IndexOf("DisplayName")
        Dim command As New OleDbCommand
        ' DisplayName is added only when the TOP 1 fill shows it missing, so repeated calls leave
        ' the table unchanged.
        If Columnindex = -1 Then
            sqlstr = "ALTER TABLE PropertyDataType ADD DisplayName Text"
            command = New OleDbCommand(sqlstr, oConn)
            command.ExecuteNonQuery()
            Dadp.Dispose()
            Dadp = Nothing
            dt.Dispose()
            dt = Nothing
        End If
        Return True
    End Function

    Public Function InsertColumnToTablePropertyDataType() As Boolean
        Dim sqlstr As String = "Select * from PropertyDataType"
        Dim dt As New DataTable
        Dim Dadp As New OleDbDataAdapter(sqlstr, oConn)
        Dadp.Fill(dt)
        For i As Integer = 0 To dt.Rows.Count - 1

            Dim command As New OleDbCommand
            ' Writes column 1 of row i into DisplayName of PropertyTypeID i+1, so the third row
            ' read updates ID 3. This pairs rows correctly only while the fill lists IDs 1, 2, 3
            ' and so on in order without gaps.
            sqlstr = "Update PropertyDataType set DisplayName = '" & EscapeSqlText(dt.Rows(i).Item(1).ToString) & "' Where PropertyTypeID= " & (i + 1)
            command = New OleDbCommand(sqlstr, oConn)
            command.ExecuteNonQuery()
        Next
        Dadp.Dispose()
        Dadp = Nothing
        dt.Dispose()
        dt = Nothing
        Return True
    End Function
    Public Function GetAllUnitFromXML() As DataTable
        Dim dt As New DataSet
        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Unit.xml")
        Dim dv As New DataView(dt.Tables(1))
        dv.Sort = "Unit ASC"
        Dim dt_Unit As DataTable = dv.ToTable
        Return dt_Unit
    End Function
    Public Function InsertValuesInUnitConversionTable() As Boolean
        Dim dt As New DataSet
        Dim dtt As New DataSet
        Dim sqlstr As String
        Dim CountConversion As Integer
        Dim UnitID1, UnitID2 As Integer
        Dim UnitInternalName1, UnitInternalName2 As String
        Dim command As New OleDbCommand

        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\UnitConversion.xml")
        Dim dv As New DataView(dt.Tables(1))
        Dim dt1 As DataTable = dv.ToTable(False, "FromUnitID", "ToUnitID", "MultiplicationFactor")

        dtt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Unit.xml")

        Dim dv_Unit As New DataView(dtt.Tables(1))
        Dim dt_Unit As DataTable = dv_Unit.ToTable(False, "UnitID", "InternalName")
        ' Each conversion in UnitConversion.xml has both unit IDs translated through Unit.xml
        ' internal names to local IDs. The row is inserted only when that local pair has no factor
        ' yet, so existing factors are kept, not overwritten.
        For j As Integer = 0 To dt1.Rows.Count - 1
            UnitID1 = dt1.Rows(j).Item(0)
            UnitID2 = dt1.Rows(j).Item(1)

            For i As Integer = 0 To dt_Unit.Rows.Count - 1

                If UnitID1 = dt_Unit.Rows(i).Item(0) Then
                    UnitInternalName1 = dt_Unit.Rows(i).Item(1)
                End If
                If UnitID2 = dt_Unit.Rows(i).Item(0) Then
                    UnitInternalName2 = dt_Unit.Rows(i).Item(1)
                End If

            Next

            sqlstr = "Select UnitID From Unit Where InternalName= '" & EscapeSqlText(UnitInternalName1) & "'"
            command = New OleDbCommand(sqlstr, oConn)
            UnitID1 = command.ExecuteScalar
            sqlstr = "Select UnitID From Unit Where InternalName= '" & EscapeSqlText(UnitInternalName2) & "'"

            command = New OleDbCommand(sqlstr, oConn)
            UnitID2 = command.ExecuteScalar
            sqlstr = "Select Count (*) From UnitConversion where FromUnitID = " & UnitID1 & " AND ToUnitId = " & UnitID2 & ""
            command = New OleDbCommand(sqlstr, oConn)
            CountConversion = command.ExecuteScalar
            If CountConversion = 0 Then
                sqlstr = "Insert into UnitConversion(FromUnitID,ToUnitID,MultiplicationFactor) Values(" & UnitID1 & ", " & UnitID2 & ", ?) "
                command = New OleDbCommand(sqlstr, oConn)
                ' The factor goes in as an OleDb positional parameter (the ?), converted with the
                ' invariant culture so the XML's dot-decimal text reads the same in every locale.
                command.Parameters.AddWithValue("?", Convert.ToDouble(dt1.Rows(j).Item(2), Globalization.CultureInfo.InvariantCulture))
                command.ExecuteNonQuery()
            End If


        Next
        dtt.Dispose()
        dtt = Nothing
        dt.Dispose()
        dt = Nothing
        dv.Dispose()
        dv = Nothing
        sqlstr = Nothing
        dt1.Dispose()
        dt1 = Nothing
        command.Dispose()
        command = Nothing
        Return True
    End Function
    Public Function InsertValuesInUnitsTableforDublicateCategory(ByVal oCatInternalName As String, ByVal oEqUnitCat As String) As Boolean
        Dim dt As New DataSet
        Dim dtUnit As New DataSet
        Dim dtCategory As New DataSet
        Dim sqlstr As String
        Dim command As New OleDbCommand
        Dim UnitID1, UnitID2 As Integer
        Dim UnitInternalName As String
        Dim countUnit As Integer
        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Units.xml")
        Dim dv_Units As New DataView(dt.Tables(1))
        Dim dt_Units As DataTable = dv_Units.ToTable(False, "UnitID", "CategoryID")

        dtUnit.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Unit.xml")
        Dim dv_Unit As New DataView(dtUnit.Tables(1))
        Dim dt_Unit As DataTable = dv_Unit.ToTable(False, "UnitID", "InternalName")


        dtCategory.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\UnitCategory.xml")
        Dim dv_Category As New DataView(dtCategory.Tables(1))
        Dim dt_Category As DataTable = dv_Category.ToTable(False, "UnitCategoryID", "InternalName")

        Dim CategoryID As Integer
        ' Finds the XML category whose InternalName equals oEqUnitCat. With no match, CategoryID
        ' stays 0, and the loop below links only units whose XML CategoryID is 0.
        For i As Integer = 0 To dt_Category.Rows.Count - 1
            If dt_Category.Rows(i).Item(1) = oEqUnitCat Then
                CategoryID = dt_Category.Rows(i).Item(0)
            End If
        Next

        ' Each XML unit in that category is translated to a local ID by internal name. It is then
        ' linked to the local category found by oCatInternalName, skipping pairs the Units table
        ' already holds.
        For j As Integer = 0 To dt_Units.Rows.Count - 1
            If CategoryID = dt_Units.Rows(j).Item(1) Then
                UnitID1 = dt_Units.Rows(j).Item(0)

                For i As Integer = 0 To dt_Unit.Rows.Count - 1
                    If UnitID1 = dt_Unit.Rows(i).Item(0) Then
                        UnitInternalName = dt_Unit.Rows(i).Item(1)
                    End If

                Next
                sqlstr = "Select UnitID From Unit Where InternalName= '" & EscapeSqlText(UnitInternalName) & "'"
                command = New OleDbCommand(sqlstr, oConn)
                UnitID1 = command.ExecuteScalar
                sqlstr = "Select UnitCategoryID From UnitCategory Where InternalName= '" & EscapeSqlText(oCatInternalName) & "'"
                command = New OleDbCommand(sqlstr, oConn)
                UnitID2 = command.ExecuteScalar

                sqlstr = "Select Count (*) From Units where UnitID = " & UnitID1 & " AND CategoryID = " & UnitID2 & ""
                command = New OleDbCommand(sqlstr, oConn)
                countUnit = command.ExecuteScalar
                If countUnit = 0 Then
                    sqlstr = "Insert into Units(UnitID,CategoryID) Values(" & UnitID1 & ", " & UnitID2 & ") "
                    command = New OleDbCommand(sqlstr, oConn)
                    command.ExecuteNonQuery()
                End If
            End If
        Next
        dt.Dispose()
        dt = Nothing
        dv_Units.Dispose()
        dv_Units = Nothing
        sqlstr = Nothing
        dt_Units.Dispose()
        dt_Units = Nothing
        command.Dispose()
        command = Nothing
        Return True
    End Function


    ''' <summary>
    ''' Rebuilds every unit-to-category link from Units.xml. Both sides of each link go from XML IDs
    ''' to internal names and then to local IDs, because local numbering can differ from the XML's.
    ''' Existing links are not duplicated.
    ''' </summary>
    Public Function InsertValuesInUnitsTable() As Boolean
        Dim dt As New DataSet
        Dim dtUnit As New DataSet
        Dim dtCategory As New DataSet
        Dim sqlstr As String
        Dim command As New OleDbCommand
        Dim UnitID1, UnitID2 As Integer
        Dim UnitInternalName, CategoryInternalName As String
        Dim CountUnits As Integer
        dt.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Units.xml")
        Dim dv_Units As New DataView(dt.Tables(1))
        Dim dt_Units As DataTable = dv_Units.ToTable(False, "UnitID", "CategoryID")

        dtUnit.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\Unit.xml")
        Dim dv_Unit As New DataView(dtUnit.Tables(1))
        Dim dt_Unit As DataTable = dv_Unit.ToTable(False, "UnitID", "InternalName")


        dtCategory.ReadXml(GetFolderPath(SpecialFolder.CommonApplicationData) & LibPath & "\Migration\UnitCategory.xml")
        Dim dv_Category As New DataView(dtCategory.Tables(1))
        Dim dt_Category As DataTable = dv_Category.ToTable(False, "UnitCategoryID", "InternalName")

        For j As Integer = 0 To dt_Units.Rows.Count - 1
            UnitID1 = dt_Units.Rows(j).Item(0)
            UnitID2 = dt_Units.Rows(j).Item(1)

            For i As Integer = 0 To dt_Unit.Rows.Count - 1
                If UnitID1 = dt_Unit.Rows(i).Item(0) Then
                    UnitInternalName = dt_Unit.Rows(i).Item(1)
                End If

            Next
            For k As Integer = 0 To dt_Category.Rows.Count - 1

                If UnitID2 = dt_Category.Rows(k).Item(0) Then
                    CategoryInternalName = dt_Category.Rows(k).Item(1)
                End If
            Next

            sqlstr = "Select UnitID From Unit Where InternalName= '" & EscapeSqlText(UnitInternalName) & "'"
            command = New OleDbCommand(sqlstr, oConn)
            UnitID1 = command.ExecuteScalar
            sqlstr = "Select UnitCategoryID From UnitCategory Where InternalName= '" & EscapeSqlText(CategoryInternalName) & "'"

            command = New OleDbCommand(sqlstr, oConn)
            UnitID2 = command.ExecuteScalar

            sqlstr = "Select Count (*) From Units where UnitID = " & UnitID1 & " AND CategoryID = " & UnitID2 & ""
            command = New OleDbCommand(sqlstr, oConn)
            CountUnits = command.ExecuteScalar
            If CountUnits = 0 Then
                sqlstr = "Insert into Units(UnitID,CategoryID) Values(" & UnitID1 & ", " & UnitID2 & ") "
                command = New OleDbCommand(sqlstr, oConn)
                command.ExecuteNonQuery()
            End If
        Next

        dt.Dispose()
        dt = Nothing
        dv_Units.Dispose()
        dv_Units = Nothing
        sqlstr = Nothing
        dt_Units.Dispose()
        dt_Units = Nothing
        command.Dispose()
        command = Nothing
        Return True
    End Function
    Public Function GetPropertyInternalName(ByVal DisplayName As String) As String
        Dim sqlstr As String = "Select InternalName From ConnectionProperty where DisplayName ='" & EscapeSqlText(DisplayName) & "'"

        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetPropertyUnitCategoryID(ByVal InternalName As String) As Integer
        ' Reads the UnitCategory column of ConnectionProperty as an integer, so the property row
        ' holds a category ID there. A name with no row gives 0.
        Dim sqlstr As String = "Select UnitCategory From ConnectionProperty where InternalName ='" & EscapeSqlText(InternalName) & "'"

        Return GetIntegerValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function GetUnitCatInternalNameByUnitID(ByVal UnitID As Integer) As String
        ' When a unit is linked to more than one category, ExecuteScalar returns the internal name
        ' from the first row the join yields.
        Dim sqlstr As String = "SELECT InternalName From UnitCategory, Units Where UnitCategory.UnitCategoryID = Units.CategoryID And Units.UnitID = " & UnitID & ""
        Return GetStringValueUsingCommandExecuteScalar(sqlstr)
    End Function
    Public Function UpdateConnectionLineAsperISO(ByVal oDataPath As String) As Boolean
        Try
            Dim sqlstr As String = "select count(*) from ConnectionType where internalname='Working'"
            ' The count is read as a Boolean and then compared with 0. VB converts False to 0, so
            ' the insert runs only when no 'Working' connection type exists.
            Dim count As Boolean = GetBooleanValueUsingCommandExecuteScalar(sqlstr)

            If count = 0 Then
                sqlstr = "Insert Into ConnectionType(ConnectionType,Layer,Color,LinePattern,LineWeight,ApplicationID,AllowEdit,InternalName) values('Working','ISO_LIN_WOR','BYLAYER','BYLAYER',0.008,1,0,'Working')"
                TransactedCommandExicuteNonQuery(sqlstr)
                Try
                    ' The new type is linked to every property from
                    ' ConnectionLineData.GetProperties, with the row index as the sort key (0, 1,
                    ' 2, ...). Any failure in this block is ignored, and the method continues.
                    Dim con As ConnectionLineData = New ConnectionLineData(oDataPath, Nothing, 0)
                    Dim CID As Integer = con.GetConnectionTypeID("Working")
                    Dim dt As DataTable = con.GetProperties()
                    For connectionTypeId As Integer = 0 To dt.Rows.Count - 1
                        con.LinkPropertytoConnectionType(CID, dt.Rows(connectionTypeId).Item(0), connectionTypeId)
                    Next
                    con.Dispose()
                    con = Nothing
                Catch ex As Exception

                End Try

            End If
            Dim isPresent As Boolean = False

            sqlstr = "select * from  ConnectionType where internalname='Working'"
            Dim dataReader As OleDbDataReader = GetDataReaderReader(sqlstr)
            Dim arrValue(2) As String
            ' The reader is placed on the first 'Working' row, and when there is one the method
            ' returns True. When Read finds none, reading Item throws and the method returns
            ' False. The Finally closes the reader in both cases.
            Try
                dataReader.Read()
                If dataReader.Item(0).ToString() IsNot Nothing Then
                    Return True
                End If

            Catch ex As Exception
                Return False
            Finally
                dataReader.Close()
            End Try


            sqlstr = "update  ConnectionType set Layer='ISO_LIN_PRE',color='BYLAYER' where internalname='Pressure'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set connectiontype='Reservoir',Layer='ISO_LIN_RES',color='BYLAYER' where internalname='Tank'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set connectiontype='Control',Layer='ISO_LIN_CON',color='BYLAYER' where internalname='Pilot'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set Layer='ISO_LIN_DRA',color='BYLAYER' where internalname='Drain'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set Layer='ISO_LIN_PRE',color='BYLAYER' where internalname='Suction'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set Layer='Line1' where internalname='Line1'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set Layer='Line2' where internalname='Line2'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set Layer='Line3' where internalname='Line3'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set Layer='Line4' where internalname='Line4'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "update  ConnectionType set Layer='Line5' where internalname='Line5'"
            TransactedCommandExicuteNonQuery(sqlstr)
            Return True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Upgrades the database in three independent stages, each guarded by the absence of one table,
    ''' so calling it again skips stages already done. The first stage's statements are committed
    ''' one by one. If it is interrupted after its marker table is created, that stage is not
    ''' entered again.
    ''' </summary>
    Public Sub UpdateTablesToHyDrawDataForHyDrawCAD2018(Optional ByVal oDPath As String = "")
        If CheckIfTableExists("LinkedPhysicalConnectionModelProperties", oDPath) = False Then
            Dim sqlstr As String = "CREATE TABLE LinkedPhysicalConnectionModelProperties(PropertyID " & GetDataType("Number") & ", LineTypeID " & GetDataType("Number") & ", SortKey " & GetDataType("Number") & ")"
            TransactedCommandExicuteNonQuery(sqlstr)

            ' LineTypeInternalName holds a language-independent key next to the localized LineType
            ' text. GetLinkedModelPropertiesToConnectionType matches on this key first.
            sqlstr = "Alter table ConnectionLineType ADD LineTypeInternalName VARCHAR(50)"
            TransactedCommandExicuteNonQuery(sqlstr)

            ' The display names are first replaced with their localized text, and the keys are
            ' then set by matching that same localized text, so these two pairs must keep this
            ' order.
            sqlstr = "Update ConnectionLineType set LineType='" & EscapeSqlText(oResManager.GetString("Pipe")) & "' where LineType='Pipe'"
            TransactedCommandExicuteNonQuery(sqlstr)
            sqlstr = "Update ConnectionLineType set LineType='" & EscapeSqlText(oResManager.GetString("Tube")) & "' where LineType='Tube'"
            TransactedCommandExicuteNonQuery(sqlstr)

            sqlstr = "Update ConnectionLineType set LineTypeInternalName='Pipe' where LineType='" & EscapeSqlText(oResManager.GetString("Pipe")) & "'"
            TransactedCommandExicuteNonQuery(sqlstr)
            sqlstr = "Update ConnectionLineType set LineTypeInternalName='Tube' where LineType='" & EscapeSqlText(oResManager.GetString("Tube")) & "'"
            TransactedCommandExicuteNonQuery(sqlstr)

            Dim Languagestr As String = oResManager.GetString("Hose")
            ' Rows 3 to 5 are inserted by position as (ID, localized name, internal key), so
            ' ConnectionLineType's columns must be in that order.
            sqlstr = "Insert Into ConnectionLineType Values (3,'" & EscapeSqlText(Languagestr) & "','Hose')"
            TransactedCommandExicuteNonQuery(sqlstr)

            Languagestr = oResManager.GetString("DrillHole")
            sqlstr = "Insert Into ConnectionLineType Values (4,'" & EscapeSqlText(Languagestr) & "','DrillHole')"
            TransactedCommandExicuteNonQuery(sqlstr)

            Languagestr = oResManager.GetString("Wire")
            sqlstr = "Insert Into ConnectionLineType Values (5,'" & EscapeSqlText(Languagestr) & "','Wire')"
            TransactedCommandExicuteNonQuery(sqlstr)

            Dim LineType As String = String.Empty
            sqlstr = "Select PropertyID from ConnectionProperty where InternalName in ('Material','NominalSize','RatedPressure','ID','OD','WallThickness')"
            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(sqlstr, "MandatoryProperties")
            Dim SortKey As Integer
            ' Each of the six listed model properties is linked to line types 1, 2 and 3, keeping
            ' its sort key from LinkConnectionProperty. A property with no row there gets sort key
            ' 0.
            For Each dRow As DataRow In dt.Rows
                sqlstr = "Select SortKey from LinkConnectionProperty where PropertyID=" & dRow("PropertyID") & ""
                SortKey = GetIntegerValueUsingCommandExecuteScalar(sqlstr)

                sqlstr = "Insert into LinkedPhysicalConnectionModelProperties(PropertyID,LineTypeID,SortKey) values (" & dRow("PropertyID") & ",1," & SortKey & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
                sqlstr = "Insert into LinkedPhysicalConnectionModelProperties(PropertyID,LineTypeID,SortKey) values (" & dRow("PropertyID") & ",2," & SortKey & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
                sqlstr = "Insert into LinkedPhysicalConnectionModelProperties(PropertyID,LineTypeID,SortKey) values (" & dRow("PropertyID") & ",3," & SortKey & ")"
                TransactedCommandExicuteNonQuery(sqlstr)

            Next
            sqlstr = "Select PropertyID from ConnectionProperty where InternalName in ('Material','NominalSize','RatedPressure')"
            dt = FillUsingAdapterAndReturnDataTable(sqlstr, "MandatoryProperties")
            ' Needs all three properties present. The first three rows of the result form the NOT
            ' IN list, and every other property loses its MandatoryItem flag. With fewer than
            ' three rows, the indexing throws.
            sqlstr = "Update ConnectionProperty Set MandatoryItem=0 where PropertyID Not In(" & dt.Rows(0)(0) & "," & dt.Rows(1)(0) & "," & dt.Rows(2)(0) & ")"
            TransactedCommandExicuteNonQuery(sqlstr)

            If CheckIfTableExists("TableNameID", oDPath) = False Then
                sqlstr = "CREATE TABLE TableNameID(LineID " & GetDataType("Number") & ", ID " & GetDataType("Number") & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
            End If
            If CheckIfTableExists("TableNameOD", oDPath) = False Then
                sqlstr = "CREATE TABLE TableNameOD(LineID " & GetDataType("Number") & ", OD " & GetDataType("Number") & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
            End If
            If CheckIfTableExists("TableNameWallThickness", oDPath) = False Then
                sqlstr = "CREATE TABLE TableNameWallThickness(LineID " & GetDataType("Number") & ", WallThickness " & GetDataType("Number") & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
            End If


            ' Values are copied into the three new tables before the columns are dropped below.
            ' Running the drops first would lose ID, OD and WallThickness for every LineID.
            sqlstr = "Select LineID,ID,OD,WallThickness from PipesNTubes"
            dt = FillUsingAdapterAndReturnDataTable(sqlstr, "CopiedPipesNTubesValues")
            For Each dRow As DataRow In dt.Rows
                sqlstr = "Insert into TableNameID values(" & dRow(0) & "," & dRow(1) & ")"
                TransactedCommandExicuteNonQuery(sqlstr)

                sqlstr = "Insert into TableNameOD values(" & dRow(0) & "," & dRow(2) & ")"
                TransactedCommandExicuteNonQuery(sqlstr)

                sqlstr = "Insert into TableNameWallThickness values(" & dRow(0) & "," & dRow(3) & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
            Next

            sqlstr = "ALTER TABLE PipesNTubes DROP COLUMN ID"
            TransactedCommandExicuteNonQuery(sqlstr)
            sqlstr = "ALTER TABLE PipesNTubes DROP COLUMN OD"
            TransactedCommandExicuteNonQuery(sqlstr)
            sqlstr = "ALTER TABLE PipesNTubes DROP COLUMN WallThickness"
            TransactedCommandExicuteNonQuery(sqlstr)

            If CheckIfTableExists("ConnectionProperty", oDPath) = True Then
                sqlstr = "DELETE ConnectionProperty.InternalName from ConnectionProperty where ConnectionProperty.InternalName='LineType'"
                TransactedCommandExicuteNonQuery(sqlstr)
            End If

        End If
        ' Links each listed design property to all five line types, again reusing its sort key
        ' from LinkConnectionDesignProperty.
        If CheckIfTableExists("LinkedPhysicalConnectionDesignProperties", oDPath) = False Then
            Dim sqlstr As String = "CREATE TABLE LinkedPhysicalConnectionDesignProperties(PropertyID " & GetDataType("Number") & ", LineTypeID " & GetDataType("Number") & ", SortKey " & GetDataType("Number") & ")"
            TransactedCommandExicuteNonQuery(sqlstr)
            Dim SortKey As Integer
            sqlstr = "Select PropertyID from ConnectionDesignProperty where InternalName in ('DesignFlow','DesignPressure','DesignLineSize')"
            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(sqlstr, "MandatoryDesignProperties")
            For Each dRow As DataRow In dt.Rows
                sqlstr = "Select SortKey from LinkConnectionDesignProperty where PropertyID=" & dRow("PropertyID") & ""
                SortKey = GetIntegerValueUsingCommandExecuteScalar(sqlstr)

                sqlstr = "Insert into LinkedPhysicalConnectionDesignProperties(PropertyID,LineTypeID,SortKey) values (" & dRow("PropertyID") & ",1," & SortKey & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
                sqlstr = "Insert into LinkedPhysicalConnectionDesignProperties(PropertyID,LineTypeID,SortKey) values (" & dRow("PropertyID") & ",2," & SortKey & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
                sqlstr = "Insert into LinkedPhysicalConnectionDesignProperties(PropertyID,LineTypeID,SortKey) values (" & dRow("PropertyID") & ",3," & SortKey & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
                sqlstr = "Insert into LinkedPhysicalConnectionDesignProperties(PropertyID,LineTypeID,SortKey) values (" & dRow("PropertyID") & ",4," & SortKey & ")"
                TransactedCommandExicuteNonQuery(sqlstr)
                sqlstr = "Insert into LinkedPhysicalConnectionDesignProperties(PropertyID,LineTypeID,SortKey) values (" & dRow("PropertyID") & ",5," & SortKey & ")"
                TransactedCommandExicuteNonQuery(sqlstr)

            Next


        End If
        ' Only line types 1 and 2 get the LineSize display property, and it is inserted as
        ' visible.
        If CheckIfTableExists("LinkedPhysicalConnectionDisplayProperties", oDPath) = False Then
            Dim sqlstr As String = "CREATE TABLE LinkedPhysicalConnectionDisplayProperties(PropertyID " & GetDataType("Number") & ", LineTypeID " & GetDataType("Number") & ", isVisible " & GetDataType("YESNO") & ")"
            TransactedCommandExicuteNonQuery(sqlstr)

            Dim isVisibleSetting As Boolean = True

            sqlstr = "Select PropertyID from ConnectionDisplayProperties where InternalName='LineSize'"
            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(sqlstr, "MandatoryDisplayProperties")
            For Each dRow As DataRow In dt.Rows

                sqlstr = "Insert into LinkedPhysicalConnectionDisplayProperties(PropertyID,LineTypeID,isVisible) values (" & dRow("PropertyID") & ",1,1)"
                TransactedCommandExicuteNonQuery(sqlstr)
                sqlstr = "Insert into LinkedPhysicalConnectionDisplayProperties(PropertyID,LineTypeID,isVisible) values (" & dRow("PropertyID") & ",2,1)"
                TransactedCommandExicuteNonQuery(sqlstr)

            Next
        End If
    End Sub
    ''' <summary>
    ''' Checks for a table through a separate ConnectionLineData connection on oDataPath, not
    ''' through oConn; an empty path is replaced by CUtility.DataPath. The helper connection is
    ''' disposed even when GetSchema throws, and the exception then propagates.
    ''' </summary>
    Public Function CheckIfTableExists(ByVal TableName As String, Optional ByVal oDataPath As String = "") As Boolean
        Dim rest(3) As String
        rest(2) = TableName
        If oDataPath = "" Then
            Dim objUtility As New CUtility
            oDataPath = objUtility.DataPath
            objUtility = Nothing
        End If
        Dim ObjConnenctionLineType As New ConnectionLineData(oDataPath, Nothing, 0)
        Dim dt As DataTable
        Try
            dt = ObjConnenctionLineType.oConn.GetSchema("Tables", rest)
        Finally
            ObjConnenctionLineType.Dispose()
        End Try
        If dt.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Uses the column set of a TOP 1 query, which is filled even for an empty table. A missing
    ''' table makes Fill raise an exception instead of returning False.
    ''' </summary>
    Public Function CheckIfColumnExists(ByVal TableName As String, ByVal ColumnName As String) As Boolean
        Dim sqlstr As String = "Select TOP 1 * from " & TableName & ""
        Dim dt As New DataTable
        Dim Dadp As New OleDbDataAdapter(sqlstr, oConn)
        Dadp.Fill(dt)
        Dim Columnindex As Integer = dt.Columns.IndexOf(ColumnName)
        If Columnindex = -1 Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Sub UpdateLibraryDetailsForHyDrawCAD2018()
        ' Stops at once when IsSubSystem already exists, so the method can run on every start.
        ' Otherwise it adds the Yes/No column and gives it a DisplayControl property through DAO
        ' on datapath. It then inserts the SubSystems row, flagged with the Access literal Yes.
        If CheckIfColumnExists("LibraryDetails", "IsSubSystem") = True Then
            Exit Sub
        End If
        Dim sqlstr As String
        Dim dbEngine As DAO.DBEngine = New DAO.DBEngine()
        Dim db As DAO.Database = dbEngine.Workspaces(0).OpenDatabase(datapath)
        sqlstr = "ALTER TABLE LibraryDetails ADD IsSubSystem YESNO"
        TransactedCommandExicuteNonQuery(sqlstr)
        Dim fld As DAO.Field = db.TableDefs("LibraryDetails").Fields("IsSubSystem")
        Dim prp As DAO.Property = fld.CreateProperty("DisplayControl", DAO.DataTypeEnum.dbInteger, 106)
        fld.Properties.Append(prp)

        sqlstr = "Insert Into LibraryDetails (LibraryName, DatabaseName, SymbolLibraryPath, IsSubSystem) Values ('SubSystems','SubsystemData.mdb','Symbols',Yes)"
        TransactedCommandExicuteNonQuery(sqlstr)

        db.Close()
        db = Nothing
        fld = Nothing
        dbEngine = Nothing
    End Sub
    Public Function CreateNewSQLDatabase(ByVal LibraryName As String) As Boolean
        ' The name is bracketed and its ] doubled, so any library name forms one identifier; for
        ' example, Lib]A gives CREATE DATABASE [Lib]]A].
        Dim sqlstr As String = "CREATE DATABASE [" & EscapeSqlName(LibraryName) & "]"
        Return CommandExicuteNonQueryForCreate(sqlstr)
    End Function
    Public Function GetDataBaseName()
        Dim qry As String
        Dim dt As DataTable
        ' For SQL Server only. Returns the first name in sys.databases other than the system
        ' databases master, tempdb, model and msdb. A failed
        ' query or no such name gives "".
        qry = "SELECT d.name DatabaseName FROM sys.databases d "
        Try
            dt = FillUsingAdapterAndReturnDataTable(qry, "Databases")
            Dim dbName = dt.Select("DatabaseName NOT IN ('master', 'tempdb', 'model', 'msdb')")(0)(0).ToString()
            Return dbName
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Sub CopyParentSchema(ByVal LibraryName As String, Optional ByVal dbName As String = Nothing)
        Dim sqlstr As String
        Dim arr() As String
        ReDim Preserve arr(5 - 1)
        arr = {"GN_PAGEDATA", "Last_Import_Info", "Last_Update_Info", "LibraryName", "MenuData"}
        'For sqlserver
        If dbName IsNot Nothing AndAlso dbName.Contains(".mdb") Then
            ' dbName names the source catalog. Nothing falls back to HydraulicGenericData, and a
            ' name containing .mdb has that text removed, so Parts.mdb becomes Parts and an Access
            ' file name can be passed.
            dbName = If(dbName?.ToString, "HydraulicGenericData")
            dbName = dbName.Replace(".mdb", "")
        Else
            dbName = If(dbName?.ToString, "HydraulicGenericData")
        End If


        For i As Integer = 0 To arr.Length - 1
            ' SELECT INTO with the never-true WHERE 1 = 2 creates each of the five tables in the
            ' new catalog with the source's columns but no rows.
            sqlstr = " Select * INTO [" & EscapeSqlName(LibraryName) & "].dbo." & arr(i) & " From [" & EscapeSqlName(dbName) & "].dbo." & arr(i) & " Where 1 = 2"
            TransactedCommandExicuteNonQuery(sqlstr)
        Next

        ' SELECT INTO does not carry over default constraints, so the defaults of 0 are added
        ' afterwards. These statements need the tables created by the loop above.
        sqlstr = "ALTER TABLE [" & EscapeSqlName(LibraryName) & "].dbo.GN_PAGEDATA ADD DEFAULT 0 FOR NodeID"
        TransactedCommandExicuteNonQuery(sqlstr)

        sqlstr = "ALTER TABLE [" & EscapeSqlName(LibraryName) & "].dbo.GN_PAGEDATA ADD DEFAULT 0 FOR IsStackable"
        TransactedCommandExicuteNonQuery(sqlstr)

        sqlstr = "ALTER TABLE [" & EscapeSqlName(LibraryName) & "].dbo.MenuData ADD DEFAULT 0 FOR SortOrder"
        TransactedCommandExicuteNonQuery(sqlstr)
    End Sub
    Public Function DeleteDatabase(ByVal LibraryName As String) As Boolean
        Dim sqlstr As String = "DROP DATABASE [" & EscapeSqlName(LibraryName) & "]"
        Return CommandExicuteNonQueryForCreate(sqlstr)
    End Function
    Public Sub RenameDatabase(ByVal OldName As String, ByVal NewName As String)
        Dim sqlstr, sqlstr1, sqlstr2 As String
        ' The first statement disconnects other sessions by rolling back their work, then the
        ' rename runs, then multi-user access is restored under the new name. Each step's result
        ' is ignored. If the rename does not happen, the last step targets a name that does not
        ' exist and the old catalog stays single-user.
        sqlstr = "ALTER DATABASE [" & EscapeSqlName(OldName) & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE"
        CommandExicuteNonQueryForCreate(sqlstr)
        sqlstr1 = "ALTER DATABASE [" & EscapeSqlName(OldName) & "] MODIFY NAME = [" & EscapeSqlName(NewName) & "]"
        CommandExicuteNonQueryForCreate(sqlstr1)
        sqlstr2 = "ALTER DATABASE [" & EscapeSqlName(NewName) & "] SET MULTI_USER WITH ROLLBACK IMMEDIATE"
        CommandExicuteNonQueryForCreate(sqlstr2)
    End Sub
    ''' <summary>
    ''' Get all the unit Details
    ''' </summary>
    ''' <returns>Datatable containing details</returns>
    Public Function GetUnitDetails() As DataTable
        ' UnitCategory is joined to Unit twice: as Unit for its metric default and as Unit_1 for
        ' its imperial default. The parenthesised join is the nesting Access needs for two joins.
        ' UnitSetting is cross-joined, so each row also carries CurrentUnitType, and a second
        ' UnitSetting row would double every row.
        Dim sqlstr As String = "Select UnitCategory.UnitCategoryID, UnitCategory.UnitCategory, UnitCategory.UnitIDMetric, UnitCategory.UnitIDImperial,"
        sqlstr = sqlstr & " Unit.Unit AS MetricUnit, Unit.UnitPrecision As MetricPrecision, Unit_1.Unit As ImperialUnit, Unit_1.UnitPrecision As ImperialPrecision, UnitSetting.CurrentUnitType "
        sqlstr = sqlstr & " From UnitSetting, (UnitCategory INNER Join Unit On UnitCategory.UnitIDMetric = Unit.UnitID) "
        sqlstr = sqlstr & " INNER Join Unit AS Unit_1 ON UnitCategory.UnitIDImperial = Unit_1.UnitID"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitDetails")
    End Function

    Public Function GetUnitDetailsForProperties(ByVal UntiCategory As DataTable) As DataTable
        Dim sqlstr As String = "Select  UnitCategory.UnitCategoryID, UnitCategory.UnitCategory, UnitCategory.UnitIDMetric, UnitCategory.UnitIDImperial,UnitCategory.InternalName,"
        sqlstr = sqlstr & " Unit.Unit AS MetricUnit, Unit.UnitPrecision As MetricPrecision, Unit_1.Unit As ImperialUnit, Unit_1.UnitPrecision As ImperialPrecision,"
        sqlstr = sqlstr & " UnitSetting.CurrentUnitType From UnitSetting, (UnitCategory INNER Join Unit On UnitCategory.UnitIDMetric = Unit.UnitID) "
        sqlstr = sqlstr & " INNER Join Unit As Unit_1 On UnitCategory.UnitIDImperial = Unit_1.UnitID where UnitCategoryID In("
        ' The IN list is built from column 1 of the input rows, so rows holding 4 and 9 give
        ' In(4,9). A single row is added only when its value is not empty, and zero rows leave the
        ' list empty.
        If UntiCategory.Rows.Count = 1 Then
            If UntiCategory.Rows(0)(1) <> "" Then
                sqlstr = sqlstr & UntiCategory.Rows(0)(1).ToString
            End If
        End If
        If UntiCategory.Rows.Count > 1 Then
            sqlstr = sqlstr & UntiCategory.Rows(0)(1).ToString

            For i As Integer = 1 To UntiCategory.Rows.Count - 1
                sqlstr = sqlstr & "," & UntiCategory.Rows(i)(1).ToString
            Next
        End If
        sqlstr = sqlstr & ")"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitDetails")
    End Function

    ''' <summary>
    ''' Get all the unit details
    ''' </summary>
    Public Function Units() As DataTable
        Dim sqlstr As String = "Select  * from Unit"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "Unit")
    End Function
    ''' <summary>
    ''' Get all unit conversion details
    ''' </summary>
    Public Function UnitConversion() As DataTable
        Dim sqlstr As String = "Select  * from UnitConversion"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitConversion")
    End Function

    Public Function GetLibraryDetails(ByVal libraryName As String) As DataTable
        Dim sqlstr As String = "Select * from LibraryDetails Where LibraryName = " & AddQuotes(libraryName)
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "LibraryDetails")
    End Function
#Region "Property Definition"
    ''' <summary>
    ''' get connection line type from database
    ''' </summary>
    Public Function GetConnectionLineType()
        ' Excludes the listed names by their LineType text only, so a line type stored under any
        ' other text stays in the result.
        Dim sqlstr As String = "Select LineType From ConnectionLineType where LineType not in  ('Drill Hole','Wire','Foro', 'Filo', 'Filo Elettrico')"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "LineType")
    End Function
    ''' <summary>
    ''' get connection model properties from database
    ''' </summary>
    Public Function GetConnectionModelProperties()
        Dim sqlstr As String
        sqlstr = "Select * From ConnectionProperty"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionModelProperty")
    End Function
    ''' <summary>
    ''' get connection design properties from database
    ''' </summary>
    Public Function GetConnectionDesignProperties()
        Dim sqlstr As String
        sqlstr = "Select * From ConnectionDesignProperty"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionDesignProperty")
    End Function


    Public Function GetLinkedModelPropertiesToConnectionType(ByVal ConnectorType As String)
        Dim sqlstr As String
        Dim dt As New DataTable
        sqlstr = "  SELECT * FROM ConnectionProperty WHERE PropertyId IN "
        sqlstr = sqlstr & "(SELECT PropertyId FROM LinkedPhysicalConnectionModelProperties WHERE LinkedPhysicalConnectionModelProperties.LineTypeId IN (SELECT LineTypeId "
        sqlstr = sqlstr & "FROM ConnectionLineType WHERE LineTypeInternalName IN ('" & EscapeSqlText(ConnectorType) & "')))"
        dt = FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionModelProperty")
        ' The first query matches the language-independent LineTypeInternalName. If it fails or
        ' finds nothing, the same query is rerun against the displayed LineType, so a localized
        ' name also works. Replace changes only that column name, since LineTypeId does not
        ' contain it.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            sqlstr = sqlstr.Replace("LineTypeInternalName", "LineType")
            dt = FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionModelProperty")
        End If
        Return dt

    End Function

    Public Function GetLinkedDesignPropertiesToConnectionType(ByVal ConnectorType As String)
        Dim sqlstr As String
        Dim dt As New DataTable
        sqlstr = "  SELECT * FROM ConnectionDesignProperty WHERE PropertyId IN"
        sqlstr = sqlstr & "(SELECT PropertyId FROM LinkedPhysicalConnectionDesignProperties WHERE LinkedPhysicalConnectionDesignProperties.LineTypeId IN (SELECT LineTypeId "
        sqlstr = sqlstr & "FROM ConnectionLineType WHERE LineTypeInternalName IN ('" & EscapeSqlText(ConnectorType) & "')))"
        ' Uses the same two-step lookup as the model version, against the design property tables.
        ' The result table is still named ConnectionModelProperty.
        dt = FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionModelProperty")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            sqlstr = sqlstr.Replace("LineTypeInternalName", "LineType")
            dt = FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionModelProperty")
        End If
        Return dt
    End Function

#End Region

    Public Function GetUnitCategoryWithUnitSetting() As DataTable
        Dim sqlstr As String = " SELECT * FROM UnitCategory , UnitSetting "
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitCategory")
    End Function

    Public Function GetUnitWithUnitPrecision() As DataTable
        ' Joins categories, the Units link table and Unit, giving one row per unit linked to a
        ' category. The category's InternalName is aliased as PropertyName to keep it apart from
        ' the unit's InternalName.
        Dim sqlstr As String = " SELECT unit.InternalName,UnitCategoryID,UnitCategory,UnitIDImperial,UnitIDMetric,UnitCategory.InternalName as PropertyName,UnitPrecision,IsUserData,Units.UnitID,CategoryID "
        sqlstr = sqlstr & " From UnitCategory, Units , Unit "
        sqlstr = sqlstr & " Where UnitCategory.UnitCategoryID = Units.CategoryID and unit.UnitID = Units.UnitID  "
        sqlstr = sqlstr & " order by UnitCategory.InternalName  "

        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitWithUnitPrecision")
    End Function

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposed flag is set only on the disposing path, but CloseConnection runs on every
        ' call. Repeating it is harmless, because CloseConnection does nothing once oConn is
        ' Nothing.
        If Not Me.disposed Then
            If disposing Then
                Me.disposed = True
            End If
        End If

        Me.CloseConnection()
    End Sub
    Public Sub CloseConnection()
        Try
            ' Closes and releases the shared connection and logs the close. Afterwards oConn is
            ' Nothing, so query methods on this object fail or fall back to their default results.
            ' Errors while closing are swallowed.
            If oConn IsNot Nothing Then
                oConn.Close()
                oConn = Nothing
                ComponentData.Log("HyDrawData Con Close")
            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
    Public Function CheckIfTblExists(ByVal TblName As String) As Boolean
        ' On SQL Server, the dbo schema of the current catalog is searched through
        ' INFORMATION_SCHEMA. On Access, the full Tables schema is scanned and column 2
        ' (TABLE_NAME) compared case-insensitively, so units matches Units. Unlike
        ' CheckIfTableExists, this uses the object's own connection.
        If UseSQLLibrary Then
            Dim strsql As String = "SELECT COUNT(*) From INFORMATION_SCHEMA.TABLES Where TABLE_SCHEMA = 'dbo'And TABLE_NAME = '" & EscapeSqlText(TblName) & "';"
            'sqlserver
            Dim existsCount As Integer = GetIntegerValueUsingCommandExecuteScalar(strsql)
            Return If(existsCount < 1, False, True)
        Else
            Return oConn.GetSchema("Tables").Rows.OfType(Of DataRow)().Any(Function(dRow) dRow(2).ToString().ToLowerInvariant().Equals(TblName.ToLowerInvariant()))
        End If
    End Function

    ''' <summary>
    ''' Gives one row per category with the name and precision of its default unit in the chosen
    ''' system. Categories whose default unit ID has no Unit row drop out of the join.
    ''' </summary>
    Public Function GetCategoriesWithDefaultUnits(ByVal UnitType As EnumUnitType) As DataTable
        Dim sqlstr As String = "SELECT Unitcategory.UnitCategoryID, Unitcategory.Unitcategory, Unit.unit, Unit.UnitPrecision"
        sqlstr = sqlstr & " FROM  Unitcategory, Unit "
        If UnitType = EnumUnitType.Imperial Then
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDImperial"
        Else
            sqlstr = sqlstr & " Where Unit.UnitId = Unitcategory.UnitIDMetric "
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "UnitCategory")
    End Function
End Class
