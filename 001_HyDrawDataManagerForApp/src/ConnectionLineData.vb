' Wraps a single OLE DB connection to the connection-line data store and answers lookups and small
' edits on ConnectionType, ConnectionProperty, ConnectionDesignProperty and their two link tables.
' The constructor chooses the store: a local HyDrawData.mdb file through the ACE provider, or a
' SQL Server catalog through SQLOLEDB with decrypted credentials. It then opens oConn, and it
' creates mvarHyDrawGenData only after that open succeeds. Most queries are built as SQL text and
' pass through three helpers: a DataTable fill, a single-value ExecuteScalar with typed wrappers,
' and TransactedCommandExicuteNonQuery for every shown write. Helper failures come back as
' Nothing, 0, an empty string or False rather than as exceptions. Dispose or CloseConnection
' releases the connection and the OLE DB object pool.
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports VestLocalization
Imports HyDrawSystem
Imports HyDrawLibraryManager_Utility
Imports System.Convert
Imports System.Text
Imports System.Globalization

Partial Public Class ConnectionLineData
    Implements IDisposable
    ''' <summary>
    ''' Shared across all instances so that it remembers, between constructions, the last SQL
    ''' catalog name for which a failed open was followed by a failed existence check; the
    ''' constructor uses it to skip the error message for a first failure on a new name.
    ''' </summary>
    Private Shared PrevLibName As String = String.Empty


    ''' <summary>
    ''' Stays unopened if the constructor returns early on an open failure, and becomes Nothing
    ''' after CloseConnection; every query method runs against whatever it holds at the time.
    ''' </summary>
    Public oConn As OleDbConnection
    Private connectionString As String
    ''' <summary>
    ''' Set only in file mode, to the full path of HyDrawData.mdb inside the chosen data folder.
    ''' </summary>
    Public datapath As String
    ''' <summary>
    ''' Created only at the end of a constructor whose open succeeded; GetPropertyUnits and
    ''' GetDesignPropertyUnits call it, so they need that successful construction.
    ''' </summary>
    Private mvarHyDrawGenData As HyDrawGenData
    ''' <summary>
    ''' Catalog name used in SQL mode; it starts as "HyDrawData" and is replaced by the utility's
    ''' SQLHyDrawData value unless reading that value throws.
    ''' </summary>
    Private HyDrawData As String = String.Empty
    Private oResManager As ResManager

    Private disposed As Boolean = False

    ''' <summary>
    ''' The disposed flag is set only when disposing is True, but the general data object and the
    ''' connection are released on every call whatever the flag says. CloseConnection copes with
    ''' oConn already being Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                Me.disposed = True
            End If
        End If
        If mvarHyDrawGenData IsNot Nothing Then
            mvarHyDrawGenData.Dispose()
        End If
        CloseConnection()
    End Sub

    ''' <summary>
    ''' Closes and clears oConn, then lets the OleDbConnection pool be released. Errors from either
    ''' step are swallowed, so callers can run this repeatedly or after a failed open.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            If oConn IsNot Nothing Then
                oConn.Close()
                oConn = Nothing
            End If
            OleDbConnection.ReleaseObjectPool()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Standard IDisposable entry point: it runs the managed cleanup path and then removes the
    ''' object from finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose of unmanaged resources.
        Dispose(True)
        ' Suppress finalization.
        System.GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' True whenever the select on ConnectionDisplayProperties executes, so the presence of the
    ''' table is what counts, not whether it has rows. Only an OleDbException gives False, and other
    ''' exception types reach the caller.
    ''' </summary>
    Public ReadOnly Property isDataAlreadyMigrated As Boolean
        Get
            Dim sqlCommandtext As String = "select * from ConnectionDisplayProperties"

            Try
                Dim oCom As New OleDbCommand(sqlCommandtext, oConn)
                oCom.ExecuteScalar()
                oCom = Nothing
                Return True

            Catch ex As OleDbException
                Return False
            End Try

        End Get
    End Property
    ''' <summary>
    ''' DataFolder defaults to DataFodlerPath when blank. HydrawUtility, when given, supplies the
    ''' SQL settings instead of a new CUtility. showMsg decides how a failed SQL open is reported.
    ''' </summary>
    Public Sub New(Optional ByVal DataFolder As String = "", Optional ByVal HydrawUtility As Object = Nothing, Optional ByVal showMsg As Short = 0)
        HyDrawData = "HyDrawData"
        oResManager = New ResManager()
        ' Any exception while reading the settings drops back to file mode with blank server and
        ' credentials. HyDrawData keeps whatever value it held at that point.
        Try
            If HydrawUtility Is Nothing Then
                outility = New HyDrawLibraryManager_Utility.CUtility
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
        Catch ex As Exception
            UseSQLLibrary = False
            SQLServerName = String.Empty
            SQLUserName = String.Empty
            SQLPassword = String.Empty
        End Try
        Dim pwd As String = Nothing
        Dim uid As String = Nothing
        If UseSQLLibrary = False Then

            ' A folder made only of spaces counts as empty because of Trim. The database file name
            ' is always HyDrawData.mdb under the chosen folder.
            If DataFolder.Trim = String.Empty Then DataFolder = DataFodlerPath
            datapath = DataFolder & "\HyDrawData.mdb"
            connectionString = "Provider=Microsoft.ACE.OLEDB.16.0;" & "OLE DB Services = -4;" & "Data Source=" & datapath
        Else
            ' SetEncryptor runs before DecryptText. The decrypted uid and pwd are kept in locals
            ' because the generic catch below passes them to CheckDBExistence.
            SetEncryptor()
            uid = DecryptText(SQLUserName)
            pwd = DecryptText(SQLPassword)
            connectionString = "" _
              & "Provider=SQLOLEDB;" _
              & "Data Source=" & SQLServerName & ";" & "Initial Catalog=" + HyDrawData + ";User id=" & uid & ";Password=" & pwd & ";"

        End If

        oConn = New OleDbConnection(connectionString)
        Try
            ' Logs before and after Open; the second line records the numeric connection state.
            ComponentData.Log("ConnectionData Con Open")
            oConn.Open()
            ComponentData.Log("connection data Con Open = " & CStr(oConn.State))
        Catch exInvalidOperation As InvalidOperationException
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & oResManager.GetString("MicrosoftAccessDatabaseEngine201064BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & oResManager.GetString("MicrosoftAccessDatabaseEngine201032BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
            ' This return and the others in this Try leave mvarHyDrawGenData as Nothing.
            Return
        Catch exSEH As System.Runtime.InteropServices.SEHException
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    Dim strPleaseMakeSureMsg As String
                    If (Is32BitAccess()) Then
                        strPleaseMakeSureMsg = oResManager.GetString("YouAreUsing32BitMicrosoftAccessDriverIn64BitOperatingSystemPleaseReconfigure64BitMicrosoftAccessDriverAndTryAgain")
                    Else
                        strPleaseMakeSureMsg = oResManager.GetString("PleaseMakeSure32BitMicrosoftOfficeIsNotInstalledAsThisWillCauseConfigurationInconsistenciesWithThe64BitMicrosoftAccessDriverUsedInTheProgram")
                    End If
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & Environment.NewLine & strPleaseMakeSureMsg, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & exSEH.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
            Return
        Catch ex As Exception

            ' In SQL mode a missing catalog can end construction without a message. With showMsg 0
            ' this happens only when the catalog name differs from PrevLibName. With showMsg 1 it
            ' happens every time the catalog is missing. Other showMsg values go straight to the
            ' message. VB's And does not short-circuit, so CheckDBExistence still runs when the
            ' names match.
            If UseSQLLibrary Then
                If showMsg = 0 Then
                    ' Example with showMsg 0, PrevLibName empty and catalog "LibA" missing: the
                    ' condition is true, PrevLibName becomes "LibA" and the constructor exits
                    ' silently. A later instance on "LibA" sees equal names and falls through to
                    ' the one-time message.
                    If Not PrevLibName.Equals(HyDrawData) And Not CheckDBExistence(HyDrawData, uid, pwd) Then
                        PrevLibName = HyDrawData
                        Exit Sub
                    End If
                Else
                    If showMsg = 1 And Not CheckDBExistence(HyDrawData, uid, pwd) Then
                        PrevLibName = HyDrawData
                        Exit Sub
                    End If
                End If

            End If
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
            End If
            Return

        End Try
        ' Reached only after a successful open. It is given the same folder and utility object, so
        ' its own settings match this connection's.
        mvarHyDrawGenData = New HyDrawGenData(DataFolder, HydrawUtility, 0)
    End Sub
    ''' <summary>
    ''' The overloads differ only in the filter column, internal name or numeric ID. Both return
    ''' Nothing if the query raises an OleDbException.
    ''' </summary>
    Public Function GetConnectionTypeData(ByVal internalName As String) As DataTable
        Dim selectCommand As String = "Select * From ConnectionType Where InternalName = " & AddQuotes(internalName)
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionTypeData")
    End Function

    Public Function GetConnectionTypeData(ByVal ConnectionTypeID As Integer) As DataTable
        Dim selectCommand As String = "Select * From ConnectionType Where ConnectionTypeID = " & ConnectionTypeID
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionTypeData")
    End Function

    Public Function GetDesignProperties() As DataTable
        Dim selectCommand As String = "Select * From ConnectionDesignProperty"
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionDesignProperty")
    End Function

    Public Function GetProperties() As DataTable
        Dim selectCommand As String = "Select * From ConnectionProperty"
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionProperty")
    End Function

    Public Function GetConnectionTypes() As DataTable
        Dim selectCommand As String = "Select * From ConnectionType"
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionType")
    End Function


    ''' <summary>
    ''' Distinct values only, one column per row, for filling a choice list of line patterns.
    ''' </summary>
    Public Function GetConnectionPattern() As DataTable
        Dim selectCommand As String = "Select distinct Linepattern From ConnectionType"
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionPattern")
    End Function


    Public Function GetConnectionLayers() As DataTable
        Dim selectCommand As String = "Select distinct Layer From ConnectionType"
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionLayer")
    End Function

    ''' <summary>
    ''' Fills the full ConnectionType table and then has ChangeLineWeightToCurntUnit adjust it in
    ''' place for UnitType. GetConnectionTypesForAPPS returns the same rows without that change.
    ''' </summary>
    Public Function GetConnectionTypes(ByVal UnitType As Utilities.EnumUnitType) As DataTable
        Dim selectCommand As String = "Select * From ConnectionType"
        Dim oDataTable As DataTable = FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionType")
        ChangeLineWeightToCurntUnit(oDataTable, UnitType)
        Return oDataTable
    End Function

    Public Function GetConnectionTypesForAPPS(ByVal UnitType As Utilities.EnumUnitType) As DataTable
        Dim selectCommand As String = "Select * From ConnectionType"
        Dim oDataTable As DataTable = FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionType")
        Return oDataTable
    End Function
    ''' <summary>
    ''' Inner join through the link table that returns only the DisplayName of each property
    ''' attached to the given type, in the link's SortKey order.
    ''' </summary>
    Public Function GetConnectionPropertyTable(ByVal connectionTypeId As Integer) As DataTable
        Dim selectCommand As String = "SELECT DisplayName FROM ConnectionProperty, LinkConnectionProperty WHERE ConnectionProperty.PropertyId = LinkConnectionProperty.PropertyID and LinkConnectionProperty.ConnectionTypeId = " & connectionTypeId & " order by sortkey"
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionProperty")
    End Function

    Public Function GetConnectionDesignPropertyTable(ByVal connectionTypeId As Integer) As DataTable
        Dim selectCommand As String = "SELECT DisplayName FROM ConnectionDesignProperty, LinkConnectionDesignProperty WHERE ConnectionDesignProperty.PropertyId = LinkConnectionDesignProperty.PropertyID and LinkConnectionDesignProperty.ConnectionTypeId = " & connectionTypeId & " order by sortkey"
        Return FillUsingAdapterAndReturnDataTable(selectCommand, "ConnectionvProperty")
    End Function

    ''' <summary>
    ''' The result table carries TableName, and a query with no matching rows gives an empty table
    ''' rather than Nothing. Nothing is returned only for an OleDbException; other exceptions, such
    ''' as a cleared oConn, propagate.
    ''' </summary>
    Private Function FillUsingAdapterAndReturnDataTable(ByVal sqlselectCommand As String, ByVal TableName As String) As DataTable
        Dim selectDataTable As New DataTable(TableName)
        Try
            Using oDataAdapter As New OleDbDataAdapter(sqlselectCommand, oConn)
                oDataAdapter.Fill(selectDataTable)
            End Using
            Return selectDataTable
        Catch ex As OleDbException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader that the caller owns and must close. Any exception gives Nothing
    ''' instead.
    ''' </summary>
    Private Function GetDataReaderReader(ByVal sqlCommandText As String) As OleDbDataReader
        Dim selectCommand As OleDbCommand
        Try
            selectCommand = New OleDbCommand(sqlCommandText, oConn)
            Dim oDataReader As OleDbDataReader = selectCommand.ExecuteReader()
            Return oDataReader
        Catch ex As Exception
            Return Nothing
        Finally
            selectCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches on the ConnectionType column, which holds the type's display text. An empty string
    ''' means no match or a failed query.
    ''' </summary>
    Public Function GetConnectionInternalName(ByVal displayName As String) As String
        Dim sqlCommandText As String = "Select InternalName From ConnectionType Where ConnectionType = " & AddQuotes(displayName)
        Return GetStringValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    ''' <summary>
    ''' A result of 0 means not found, a null value, or a failed query, because of how the integer
    ''' helper converts.
    ''' </summary>
    Public Function GetConnectionTypeID(ByVal InternalName As String) As Integer
        Dim sqlCommandText As String = "Select ConnectionTypeId From ConnectionType Where InternalName = " & AddQuotes(InternalName)
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetPropertyDisplayName(ByVal PropertyID As Integer) As String
        Dim sqlCommandText As String = "Select DisplayName From ConnectionProperty Where PropertyID = " & PropertyID
        Return GetStringValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetPropertyDisplayName(ByVal InternalName As String) As String
        Dim sqlCommandText As String = "Select DisplayName From ConnectionProperty Where InternalName = " & AddQuotes(InternalName)
        Return GetStringValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetPropertyInternalName(ByVal displayName As String) As String
        Dim sqlCommandText As String = "Select InternalName From ConnectionProperty Where displayName = " & AddQuotes(displayName)
        Return GetStringValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetPropertyInternalName(ByVal PropertyID As Integer) As String
        Dim selectCommand As String = "Select InternalName From ConnectionProperty where PropertyID =" & PropertyID
        Return GetStringValueUsingCommandExecuteScalar(selectCommand)
    End Function

    Public Function GetDesignPropertyInternalName(ByVal displayName As String) As String
        Dim sqlCommandText As String = "Select InternalName From ConnectionDesignProperty Where displayName = " & AddQuotes(displayName)
        Return GetStringValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetDesignPropertyInternalName(ByVal PropertyID As Integer) As String
        Dim selectCommand As String = "Select InternalName From ConnectionDesignProperty Where PropertyID =" & PropertyID
        Return GetStringValueUsingCommandExecuteScalar(selectCommand)
    End Function


    Public Function GetDesignPropertyDisplayName(ByVal PropertyId As Integer) As String
        Dim sqlCommandText As String = "Select DisplayName From ConnectionDesignProperty Where PropertyId = " & PropertyId
        Return GetStringValueUsingCommandExecuteScalar(sqlCommandText)
    End Function


    Public Function GetDesignPropertyDisplayName(ByVal oInternalName As String) As String
        ' Single quotes are doubled so the name can sit inside a SQL literal, for example Pipe's
        ' end becomes 'Pipe''s end'. The same quoting is used in the lookups that follow.
        Dim sqlCommandText As String = "Select DisplayName From ConnectionDesignProperty Where InternalName = '" + Replace(oInternalName, "'", "''") + "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetDesignPropertyID(ByVal displayname As String) As Integer
        Dim sqlCommandText As String = "Select PropertyID From ConnectionDesignProperty Where DisplayName = '" & Replace(displayname, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetPropertyID(ByVal displayname As String) As Integer
        Dim sqlCommandText As String = "Select PropertyID From ConnectionProperty Where DisplayName = '" & Replace(displayname, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetPropertyIDByInternalName(ByVal InternalName As String) As Integer
        Dim sqlCommandText As String = "Select PropertyID From ConnectionProperty Where InternalName = '" & Replace(InternalName, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function


    ''' <summary>
    ''' 0 means no matching property or no unit category, and the unit methods below treat 0 as "no
    ''' unit".
    ''' </summary>
    Public Function GetPropertyUnitCategoryID(ByVal InternalName As String) As Integer
        Dim sqlCommandText As String = "Select UnitCategory From ConnectionProperty Where InternalName = " & "'" & Replace(InternalName, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)

    End Function
    Public Function GetDesignPropertyUnitCategoryID(ByVal InternalName As String) As Integer
        Dim sqlCommandText As String = "Select UnitCategory From ConnectionDesignProperty Where InternalName = " & "'" & Replace(InternalName, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    ''' <summary>
    ''' VB treats a nonzero Integer as True, so any category ID other than 0 asks mvarHyDrawGenData
    ''' for the default unit of that category in UnitType. Otherwise the result is an empty string.
    ''' </summary>
    Public Function GetDesignPropertyUnits(ByVal InternalName As String, ByVal UnitType As Utilities.EnumUnitType) As String
        Dim UnitCategoryID As Integer = GetDesignPropertyUnitCategoryID(InternalName)
        If UnitCategoryID Then
            Dim units As String = mvarHyDrawGenData.GetDefaultUnit(UnitCategoryID, UnitType)
            Return units
        End If
        Return String.Empty
    End Function

    Public Function GetPropertyUnits(ByVal InternalName As String, ByVal UnitType As Utilities.EnumUnitType) As String
        Dim UnitCategoryID As Integer = GetPropertyUnitCategoryID(InternalName)
        If UnitCategoryID Then
            Dim units As String = mvarHyDrawGenData.GetDefaultUnit(UnitCategoryID, UnitType)
            Return units
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' An empty table gives a null Max, which the integer helper turns into 0, so the first
    ''' generated name uses 1. The result is narrowed to Short on return.
    ''' </summary>
    Private Function GetMaxDesignPropertyID() As Short
        Dim sqlCommandText As String = "Select Max(PropertyID) from ConnectionDesignProperty"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Private Function GetMaxPropertyID() As Short
        Dim sqlCommandText As String = "Select Max(PropertyID) from ConnectionProperty"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    ''' <summary>
    ''' Same query as GetMaxSortKey, but the result keeps Integer width instead of being narrowed to
    ''' Short.
    ''' </summary>
    Public Function GetConnectionPropertyMaxSortKey(ByVal compTypeId As Integer) As Integer
        Dim sqlCommandText As String = "Select MAX(SortKey) from LinkConnectionProperty  where ConnectionTypeId=" & compTypeId
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function GetMaxSortKey(ByVal connTypeID As Integer) As Short
        Dim selectCommand As String = "Select Max(SortKey) from LinkConnectionProperty Where ConnectionTypeId =" & connTypeID
        Return GetIntegerValueUsingCommandExecuteScalar(selectCommand)
    End Function


    Public Function GetMaxDesignPropSortKey(ByVal connTypeID As Integer) As Short
        Dim selectCommand As String = "Select Max(SortKey) from LinkConnectionDesignProperty Where ConnectionTypeId =" & connTypeID
        Return GetIntegerValueUsingCommandExecuteScalar(selectCommand)
    End Function
    ''' <summary>
    ''' Gives 0 both when the link row is missing and when the query fails, so 0 cannot tell those
    ''' cases apart.
    ''' </summary>
    Public Function GetSortKey(ByVal connTypeID As Integer, ByVal PropertyID As Integer) As Integer
        Dim selectCommand As String = "Select SortKey From LinkConnectionProperty Where ConnectionTypeId =" & connTypeID & " and PropertyID = " & PropertyID
        Return GetIntegerValueUsingCommandExecuteScalar(selectCommand)
    End Function

    Public Function GetDesignSortKey(ByVal connTypeID As Integer, ByVal PropertyID As Integer) As Integer
        Dim selectCommand As String = "Select SortKey From LinkConnectionDesignProperty Where ConnectionTypeId =" & connTypeID & " and PropertyID = " & PropertyID
        Return GetIntegerValueUsingCommandExecuteScalar(selectCommand)
    End Function

    ''' <summary>
    ''' False when no property has that display name, when the flag is null, or when the query
    ''' fails.
    ''' </summary>
    Public Function IsConnPropManadatory(ByVal propertyDisplayName As String) As Boolean
        Dim sqlCommandText As String = "Select MandatoryItem from ConnectionProperty where displayName='" & Replace(propertyDisplayName, "'", "''") & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(sqlCommandText)
    End Function

    Public Function IsConnDesignPropManadatory(ByVal propertyDisplayName As String) As Boolean
        Dim sqlCommandText As String = "Select MandatoryItem from ConnectionDesignProperty where displayName='" & Replace(propertyDisplayName, "'", "''") & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(sqlCommandText)
    End Function


    ''' <summary>
    ''' Count(*) makes duplicates harmless: any count above 0, such as 2 for a repeated name,
    ''' converts to True.
    ''' </summary>
    Public Function isPropertyExists(ByVal displayName As String) As Boolean
        Dim sqlCommandText As String = "Select Count(*) From ConnectionProperty Where DisplayName = '" & Replace(displayName, "'", "''") & "'"
        Dim id As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If id Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Function isPropertyExistsByInternalName(ByVal InternalName As String) As Boolean
        Dim sqlCommandText As String = "Select Count(*) From ConnectionProperty Where InternalName = '" & Replace(InternalName, "'", "''") & "'"
        Dim id As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If id Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Function isConnectionTypeExists(ByVal ConnectionType As String) As Boolean
        Dim sqlCommandText As String = "Select Count(*) From ConnectionType Where ConnectionType = '" & Replace(ConnectionType, "'", "''") & "'"
        Dim id As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If id Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tests the pair of type and property in the link table rather than either ID on its own.
    ''' </summary>
    Public Function IsPropertyLinkedToConnectionType(ByVal connTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim sqlCommandText As String = "Select Count(*) From LinkConnectionProperty Where ConnectionTypeId = " & connTypeID & " and propertyID = " & propertyID
        Dim id As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If id Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsDesignPropertyLinkedToConnectionType(ByVal connTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim sqlCommandText As String = "Select Count(*) From LinkConnectionDesignProperty Where ConnectionTypeId = " & connTypeID & " and propertyID = " & propertyID
        Dim id As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If id Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Function isDesignPropertyExists(ByVal displayName As String) As Boolean
        Dim sqlCommandText As String = "Select Count(*) From ConnectionDesignProperty Where DisplayName = '" & Replace(displayName, "'", "''") & "'"
        Dim id As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCommandText)
        If id Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Convert.ToInt32 maps Nothing to 0, and a DBNull throws and is caught as 0. So "no row",
    ''' "null value" and "failed query" all read as 0.
    ''' </summary>
    Private Function GetIntegerValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Integer
        Dim value As Object = GetValueUsingCommandExecuteScalar(sqlCommandText)
        Try
            Return Convert.ToInt32(value)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' ExecuteScalar gives Nothing for no rows, and DBNull.ToString gives an empty string, so both
    ''' cases end up as an empty string.
    ''' </summary>
    Private Function GetStringValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As String
        Dim value As Object = GetValueUsingCommandExecuteScalar(sqlCommandText)
        If value Is Nothing Then
            Return String.Empty
        Else
            Return value.ToString()
        End If
    End Function

    ''' <summary>
    ''' Nothing converts to False, and a DBNull throws and is caught as False.
    ''' </summary>
    Private Function GetBooleanValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Boolean
        Dim value As Object = GetValueUsingCommandExecuteScalar(sqlCommandText)
        Try
            Return Convert.ToBoolean(value)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every exception, including a bad table name or a closed connection, is turned into Nothing.
    ''' A failed query therefore looks the same as an empty result to all three typed wrappers.
    ''' </summary>
    Private Function GetValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Object
        Dim selectCommand As OleDbCommand
        Try
            selectCommand = New OleDbCommand(sqlCommandText, oConn)
            Return selectCommand.ExecuteScalar()
        Catch ex As Exception
            Return Nothing
        Finally
            selectCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rewrites one link row's SortKey and returns whatever Boolean
    ''' TransactedCommandExicuteNonQuery reports.
    ''' </summary>
    Public Function UpdateSortKey(ByVal connTypeID As Integer, ByVal PropertyID As Integer, ByVal sortKey As Integer) As Boolean
        Dim sqlCommandText As String
        Dim oTran As OleDbTransaction = Nothing
        sqlCommandText = "Update LinkConnectionProperty Set SortKey=" & sortKey & " Where ConnectionTypeId =" & connTypeID & " and PropertyID = " & PropertyID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function

    Public Function UpdateDesignSortKey(ByVal connTypeID As Integer, ByVal PropertyID As Integer, ByVal sortKey As Integer) As Boolean
        Dim sqlCommandText As String
        Dim oTran As OleDbTransaction = Nothing
        sqlCommandText = "Update LinkConnectionDesignProperty Set SortKey=" & sortKey & " Where ConnectionTypeId =" & connTypeID & " and PropertyID = " & PropertyID
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function

    ''' <summary>
    ''' The caller supplies the internal name. isDisplay is written through GetBooleanValue so the
    ''' literal fits the SQL text.
    ''' </summary>
    Public Function InsertProperty(ByVal internalName As String, ByVal DisplayName As String, ByVal dataType As Integer, ByVal UnitcategoryID As Integer, ByVal isDisplay As Boolean) As Boolean
        Dim sqlCommandText As String = "Insert Into ConnectionProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & AddQuotes(internalName) & "," & AddQuotes(DisplayName) & "," & dataType & "," & UnitcategoryID & "," & GetBooleanValue(isDisplay) & ")"
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function


    Public Function InsertProperty(ByVal DisplayName As String, ByVal dataType As Integer, ByVal UnitcategoryID As Integer, ByVal isDisplay As Boolean) As Boolean
        ' In VB, + binds tighter than &, so the number is added first. For example, a current
        ' maximum ID of 7 gives "ConnectionProperty8".
        Dim internalName As String = "ConnectionProperty" & GetMaxPropertyID() + 1
        Dim sqlCommandText As String = "Insert Into ConnectionProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & AddQuotes(internalName) & "," & AddQuotes(DisplayName) & "," & dataType & "," & UnitcategoryID & "," & GetBooleanValue(isDisplay) & ")"
        Return TransactedCommandExicuteNonQuery(sqlCommandText)
    End Function

    ''' <summary>
    ''' Creates a placeholder property with data type 1, unit category 0 and display off, and
    ''' returns its display name, or an empty string if the insert fails. GetMaxPropertyID is read
    ''' twice before the insert, so both names carry the same number. For example, a maximum of 12
    ''' gives "Property13" and the resource text followed by " 13".
    ''' </summary>
    Public Function InsertProperty() As String
        Dim internalName As String = "Property" & GetMaxPropertyID() + 1
        Dim DisplayName As String = oResManager.GetString("Property") + " " + (GetMaxPropertyID() + 1).ToString
        Dim sqlCommandText As String = "Insert Into ConnectionProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & AddQuotes(internalName) & "," & AddQuotes(DisplayName) & "," & 1 & "," & 0 & "," & GetBooleanValue(False) & ")"
        If (TransactedCommandExicuteNonQuery(sqlCommandText)) Then
            Return DisplayName
        End If
        Return String.Empty
    End Function


    ''' <summary>
    ''' Same pattern on ConnectionDesignProperty. For example, a maximum design ID of 4 gives
    ''' "DesignProperty5" and the resource text followed by " 5", and an empty table starts at 1.
    ''' </summary>
    Public Function InsertDesignProperty() As String
        Dim internalName As String = "DesignProperty" & GetMaxDesignPropertyID() + 1
        Dim DisplayName As String = oResManager.GetString("DesignProperty") + " " + (GetMaxDesignPropertyID() + 1).ToString
        Dim sqlCommandText As String = "Insert Into ConnectionDesignProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & AddQuotes(internalName) & "," & AddQuotes(DisplayName) & "," & 1 & "," & 0 & "," & GetBooleanValue(False) & ")"
        If (TransactedCommandExicuteNonQuery(sqlCommandText)) Then
            Return DisplayName
        End If
        Return String.Empty
    End Function


End Class
