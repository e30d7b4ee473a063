' Reads and writes the port library: port types, port sizes, cavity names, port and design
' property definitions, and the display-property tables. The constructor opens one OleDb
' connection, either to ComponentData.mdb or to a SQL Server catalog. Every method builds SQL text
' and runs it on that connection through a few helpers: FillUsingAdapterAndReturnDataTable for
' tables, the ExecuteScalar wrappers for single values, and the NonQuery helpers for writes.
' Lookups report "not found" as 0 or an empty string, and the insert and update paths use that to
' create missing port types and cavities first. Units, precisions and conversion factors come from
' a HyDrawGenData instance created once the connection is open.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>
''' Dispose closes oConn and disposes the HyDrawGenData instance. Query methods return data only
''' when the constructor got past oConn.Open, because every early exit there leaves the connection
''' closed and mvarHyDrawGenData unset.
''' </summary>
Public Class ExternalPortData
    Implements IDisposable
    ''' <summary>
    ''' The one connection that every query, command and transaction in this class runs on. It is
    ''' opened only in the constructor and set to Nothing by CloseConnection. Nothing reopens it, so
    ''' calls made after CloseConnection fail inside the helpers.
    ''' </summary>
    Dim oConn As System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' Built once in the constructor, either from the Access file path or from the server name,
    ''' catalog and decrypted credentials.
    ''' </summary>
    Dim connectionString As String
    ''' <summary>
    ''' Full path of the ComponentData.mdb file; it is set only in Access mode and stays Nothing
    ''' when the SQL Server library is used.
    ''' </summary>
    Public datapath As String
    ''' <summary>
    ''' Supplies unit names, unit IDs, precisions, conversion factors and property type names. It is
    ''' created only after oConn opens, so it stays Nothing when the constructor exits early, and
    ''' every method that calls into it then throws NullReferenceException.
    ''' </summary>
    Private mvarHyDrawGenData As HyDrawGenData
    Private mvarComponentData As ComponentData
    ''' <summary>
    ''' Catalog name used as Initial Catalog on SQL Server. The constructor sets it to ComponentData
    ''' and then replaces it with SQLComponentData from the settings object when that read succeeds.
    ''' </summary>
    Dim ExtPortData As String = String.Empty

    ''' <summary>
    ''' Supplies localized strings for the connection error boxes, for default names of new
    ''' properties, and for the Pressure and Flow category names passed to unit lookups.
    ''' </summary>
    Private oResManager As New VestLocalization.ResManager
    ''' <summary>
    ''' Only records that Dispose(True) ran; no method checks it before using the connection.
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' The disposing test only sets the flag. The cleanup below runs on every call, whatever
    ''' disposing is and whether or not the object was already disposed. A second call disposes
    ''' mvarHyDrawGenData again, while CloseConnection leaves oConn alone because the first call
    ''' already set it to Nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Set the Boolean flag to True to indicate the object has already been released.
                Me.disposed = True

            End If
        End If

        'dispose Object
        If Not mvarHyDrawGenData Is Nothing Then
            mvarHyDrawGenData.Dispose()
        End If
        CloseConnection()
    End Sub

    ''' <summary>
    ''' Closes and drops oConn, then lets OleDb release its connection pool once the last pooled
    ''' connection is released. Every exception is swallowed, so a failed close is never reported.
    ''' Calling it again only repeats ReleaseObjectPool, because oConn is already Nothing.
    ''' </summary>
    Public Sub CloseConnection()
        Try

            If Not oConn Is Nothing Then
                oConn.Close()
                ComponentData.Log("After ExternalPortData Con Close")
                oConn = Nothing
            End If
            ' Runs even when oConn was already Nothing, so the pool release is requested on every
            ' call.
            System.Data.OleDb.OleDbConnection.ReleaseObjectPool()
        Catch ex As System.Exception
        End Try

    End Sub


    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' This object will be cleaned up by the Dispose method.
        ' Therefore, you should call GC.SupressFinalize to
        ' take this object off the finalization queue 
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Checks whether PortDisplayProperties exists by querying it: a missing table raises
    ''' OleDbException and gives False. Only the exception type is tested, so any other OleDb
    ''' failure also reads as not migrated, while other exception types reach the caller.
    ''' UpdateDatabaseForDisplayProperties is the method that creates this table.
    ''' </summary>
    ReadOnly Property isDataAlreadyMigrated() As Boolean
        Get
            Dim sSqlStmt As String = "select * from PortDisplayProperties"
            Try
                Dim oComm As New OleDbCommand(sSqlStmt, oConn)
                ' ExecuteScalar fetches at most the first value, which is enough to prove that the
                ' table can be read; the value itself is discarded.
                oComm.ExecuteScalar()
                oComm = Nothing
                Return True
            Catch oleDbEx As System.Data.OleDb.OleDbException
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Reads the connection settings, builds the connection string for Access or SQL Server, and
    ''' opens oConn. HyDrawGenData is created and the PortType column widened only when the open
    ''' succeeds. Without a utility object a new CUtility supplies the settings. Otherwise they are
    ''' read late-bound from HydrawUtility, so any object exposing these member names works.
    ''' </summary>
    Sub New(Optional ByVal DataFolder As String = "", Optional ByVal HydrawUtility As Object = Nothing)
        ' Default catalog name. It survives when reading the settings throws before
        ' SQLComponentData is reached, because the Catch below does not reset it.
        ExtPortData = "ComponentData"

        Try
            If HydrawUtility Is Nothing Then
                outility = New HyDrawLibraryManager_Utility.CUtility()
                UseSQLLibrary = outility.UseSQLLibrary
                SQLServerName = outility.SQLServerName
                SQLUserName = outility.SQLUserName
                SQLPassword = outility.SQLPassword
                ExtPortData = outility.SQLComponentData
            Else
                ' Late-bound reads are resolved at run time. A member missing on HydrawUtility
                ' therefore throws and lands in the Catch below, which switches to Access mode.
                UseSQLLibrary = HydrawUtility.UseSQLLibrary
                SQLServerName = HydrawUtility.SQLServerName
                SQLUserName = HydrawUtility.SQLUserName
                SQLPassword = HydrawUtility.SQLPassword
                ExtPortData = HydrawUtility.SQLComponentData
            End If
        Catch
            ' Any failure while reading the settings falls back to the local Access file with
            ' blank SQL settings. Values assigned before the failure are overwritten here, apart
            ' from ExtPortData.
            UseSQLLibrary = False
            SQLServerName = String.Empty
            SQLUserName = String.Empty
            SQLPassword = String.Empty
        End Try

        ' Access mode: the database is ComponentData.mdb inside DataFolder. For example, a folder
        ' Lib gives Lib\ComponentData.mdb.
        If Not UseSQLLibrary Then
            If DataFolder.Trim() = String.Empty Then
                ' A blank folder is replaced by DataFodlerPath. The replaced value is also what
                ' HyDrawGenData receives further down.
                DataFolder = DataFodlerPath
            End If
            datapath = DataFolder & "\ComponentData.mdb"
            connectionString = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;Data Source=" & datapath

        Else
            ' SetEncryptor runs before both DecryptText calls. The stored user name and password
            ' are decrypted only here, and the plain values go straight into the connection
            ' string.
            SetEncryptor()
            Dim decryptedUserName As String = DecryptText(SQLUserName)
            Dim decryptedPassword As String = DecryptText(SQLPassword)
            connectionString = "Provider=SQLOLEDB;Data Source=" & SQLServerName & ";Initial Catalog=" & ExtPortData & ";User id=" & decryptedUserName & ";Password=" & decryptedPassword & ";"
        End If

        ' The connection object exists from here on even if Open fails. Dispose and
        ' CloseConnection can therefore always close it.
        oConn = New System.Data.OleDb.OleDbConnection(connectionString)

        Try
            ComponentData.Log("Before ExternalPortData Con Open")

            oConn.Open()

            ComponentData.Log("External port data Con Open = " & oConn.State)
        Catch ex As InvalidOperationException
            ComponentData.Log("Opex" & ex.Message)
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") + System.Environment.NewLine + oResManager.GetString("MicrosoftAccessDatabaseEngine201064BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") + System.Environment.NewLine + oResManager.GetString("MicrosoftAccessDatabaseEngine201032BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
            ' Returning here leaves mvarHyDrawGenData as Nothing and skips
            ' UpdatePortTypeFieldSize. The caller still receives the object, with a closed
            ' connection.
            Exit Sub
        Catch ex As SEHException
            ComponentData.Log("SHEex" & ex.Message)
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    Dim msg As String
                    If Is32BitAccess() Then
                        msg = oResManager.GetString("YouAreUsing32BitMicrosoftAccessDriverIn64BitOperatingSystemPleaseReconfigure64BitMicrosoftAccessDriverAndTryAgain")
                    Else
                        msg = oResManager.GetString("PleaseMakeSure32BitMicrosoftOfficeIsNotInstalledAsThisWillCauseConfigurationInconsistenciesWithThe64BitMicrosoftAccessDriverUsedInTheProgram")
                    End If
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & System.Environment.NewLine & System.Environment.NewLine & msg, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & System.Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ComponentData.Log("ex" & ex.Message)
            If ConnErrorMsgShown = False Then
                ConnErrorMsgShown = True
                MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & System.Environment.NewLine & ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
            End If
            Exit Sub
        End Try

        ' Reached only after a successful Open. It gets the same DataFolder (already replaced when
        ' blank in Access mode) and the same utility object as this class.
        mvarHyDrawGenData = New HyDrawGenData(DataFolder, HydrawUtility, 0)
        ' Runs last because it queries oConn. Its own failures are swallowed, so the constructor
        ' cannot fail at this step.
        UpdatePortTypeFieldSize()
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal; for example, O'Ring
    ''' becomes O''Ring. Nothing comes back as Nothing, and concatenating Nothing into the SQL gives
    ''' an empty literal ''.
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Parses the text with the current culture. On success it writes the number unquoted in
    ''' invariant round-trip form. Text that does not parse is returned as a quoted, escaped
    ''' literal. NumberStyles.Float allows no group separator, so under a dot-decimal culture
    ''' "12.50" gives 12.5 while "1,000" stays '1,000'.
    ''' </summary>
    Private Function FormatSqlNumber(ByVal value As String) As String
        Dim number As Double
        If Double.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, number) Then
            Return number.ToString("R", CultureInfo.InvariantCulture)
        End If
        Return "'" & EscapeSqlText(value) & "'"
    End Function

    ''' <summary>
    ''' Distinct ratings across the sizes of every port type, in a table named PressureRating.
    ''' Nothing if the query fails.
    ''' </summary>
    Function GetPortPrRating() As DataTable
        Dim sSqlStmt As String

        sSqlStmt = "Select Distinct RatedPressure From PortSize "

        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PressureRating")
    End Function
    ''' <summary>
    ''' All PortProperty columns in sortkey order, which is the order UpdatePortPropertySortKey
    ''' writes.
    ''' </summary>
    Public Function GetProperties() As DataTable

        Dim sSqlStmt As String

        sSqlStmt = "Select * From PortProperty order by sortkey"
        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortProperty")

    End Function
    ''' <summary>
    ''' All PortDesignProperty columns in sortkey order, as maintained by
    ''' UpdatePortDesignPropertySortKey.
    ''' </summary>
    Public Function GetDesignProperties() As DataTable

        Dim sSqlStmt As String
        sSqlStmt = "Select * From PortDesignProperty order by sortkey"
        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortDesignProperty")

    End Function
    ''' <summary>
    ''' Only the distinct type names. GetPortTypeTable returns whole PortType rows in the same
    ''' order.
    ''' </summary>
    Public Function GetPortType() As DataTable

        Dim sSqlStmt As String
        sSqlStmt = "Select Distinct PortType from PortType order by PortType "
        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortType")

    End Function
    Public Function GetPortTypeTable() As DataTable

        Dim sSqlStmt As String
        sSqlStmt = "Select * from PortType order by PortType "
        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortTypetable")

    End Function

    ''' <summary>
    ''' Loads every size of PortType, then narrows the rows in memory. The first filter keeps rows
    ''' whose RatedPressure is at least maxPressure. The second keeps rows whose pressure-line or
    ''' return-line maximum flow, chosen by pressureLine, is at least maxFlow. A blank or Nothing
    ''' limit skips its filter. A filter with no match empties the table but keeps its columns. If
    ''' the load returns Nothing, Select throws and the method returns Nothing.
    ''' </summary>
    Public Function GetPortSizeData(ByVal pressureLine As Boolean, ByVal PortType As String, ByVal maxPressure As String, ByVal maxFlow As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable


        If maxPressure Is Nothing Then
            maxPressure = String.Empty
        End If

        If maxFlow Is Nothing Then
            maxFlow = String.Empty
        End If

        Dim odata As DataTable = GetPortSizeData(PortType)
        Dim sqlCondition As String
        Try
            If (maxPressure <> String.Empty) Then
                ' The limit goes into a DataTable.Select expression as a quoted literal;
                ' EscapeSqlText doubles any quote inside it.
                Dim FilterRows() As DataRow = odata.Select("RatedPressure >='" & EscapeSqlText(maxPressure) & "'")
                If FilterRows.GetUpperBound(0) >= 0 Then
                    'Creates a new table with same properties
                    Dim NewTable As DataTable = odata.Clone
                    Dim dtrow As DataRow
                    For index As Integer = 0 To FilterRows.GetUpperBound(0)
                        dtrow = NewTable.NewRow
                        For colIndex As Integer = 0 To odata.Columns.Count - 1
                            dtrow(colIndex) = FilterRows(index)(colIndex)
                        Next
                        NewTable.Rows.Add(dtrow)
                    Next
                    odata = NewTable.Copy
                Else
                    odata.Clear()
                End If
            End If

            ' The condition is built even when maxFlow is blank, but it is only used below when
            ' maxFlow is not blank.
            If pressureLine Then
                sqlCondition = "PressureLineMaxFlow >='" & EscapeSqlText(maxFlow) & "'"
            Else
                sqlCondition = "ReturnLineMaxFlow >='" & EscapeSqlText(maxFlow) & "'"
            End If

            If (maxFlow <> String.Empty) Then
                Dim FilterRows() As DataRow = odata.Select(sqlCondition)
                If FilterRows.GetUpperBound(0) >= 0 Then
                    'Creates a new table with same properties
                    Dim NewTable As DataTable = odata.Clone
                    Dim dtrow As DataRow
                    For index As Integer = 0 To FilterRows.GetUpperBound(0)
                        dtrow = NewTable.NewRow
                        For colIndex As Integer = 0 To odata.Columns.Count - 1
                            dtrow(colIndex) = FilterRows(index)(colIndex)
                        Next
                        NewTable.Rows.Add(dtrow)
                    Next
                    odata = NewTable.Copy
                Else
                    odata.Clear()
                End If
            End If

            Return odata
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the same table as the one-argument overload; the UnitType argument plays no part in
    ''' the result.
    ''' </summary>
    Public Function GetPortSizeForPortType(ByVal PortType As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        Dim odata As DataTable = GetPortSizeForPortType(PortType)

        Try

            Return odata
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns only PortSizeId and PortSize. A blank PortType runs no query, and the function ends
    ''' with its default result, Nothing. Because the joins are inner, a size whose
    ''' CavityFootprintName matches no CavityNameID is left out.
    ''' </summary>
    Public Function GetPortSizeForPortType(ByVal PortType As String) As DataTable
        Dim sSqlStmt As String
        If PortType <> String.Empty Then
            sSqlStmt = "Select  PortSizeId, PortSize"
            sSqlStmt += " From PortSize, PortType, CavityName"
            sSqlStmt += " Where PortSize.PortTypeID = PortType.PortTypeId  and PortSize.CavityFootprintName = CavityName.CavityNameID And PortType.PortTypeID IN(Select PortTypeID From PortType Where PortType = '" & EscapeSqlText(PortType) & "')"
            Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortSizeData")
        Else

        End If

    End Function
    ''' <summary>
    ''' With a type, returns that type's sizes; with a blank type, returns every size, with PortType
    ''' as the next-to-last column. The column order differs between the two forms, so read the
    ''' columns by name. A non-blank portsize adds a prefix match: "G1" becomes LIKE 'G1%' and also
    ''' matches "G1/2" and "G1/4". The inner joins drop sizes with no matching cavity row.
    ''' </summary>
    Public Function GetPortSizeData(ByVal PortType As String, Optional ByVal portsize As String = "") As DataTable

        Dim sSqlStmt As String

        If PortType <> String.Empty Then
            sSqlStmt = "Select  PortSizeId,PortSize,Description,PortType,RatedPressure, PressureLineMaxFlow,ReturnLineMaxFlow,NominalID,Mounting,WithOring,withThroughBoltHoles, CavityName.CavityName"
            sSqlStmt += " From PortSize, PortType, CavityName"
            sSqlStmt += " Where PortSize.PortTypeID = PortType.PortTypeId   and PortSize.CavityFootprintName = CavityName.CavityNameID And PortType.PortTypeID IN(Select PortTypeID From PortType Where PortType = '" & EscapeSqlText(PortType) & "')"
        Else
            sSqlStmt = "Select  PortSizeId,PortSize,Description,RatedPressure,PressureLineMaxFlow,ReturnLineMaxFlow,NominalID,Mounting,WithOring,withThroughBoltHoles, PortType.PortType, CavityName.CavityName"
            sSqlStmt += " From PortSize, PortType, CavityName"
            sSqlStmt += " Where   PortSize.PortTypeID = PortType.PortTypeId  and  PortSize.CavityFootprintName = CavityName.CavityNameID"
        End If
        If portsize.Trim() <> String.Empty Then
            sSqlStmt = sSqlStmt & " and PortSize Like '" & EscapeSqlText(portsize) & "%'"
        End If
        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortSizeData")

    End Function
    ''' <summary>
    ''' Same columns and joins as GetPortSizeData(PortType, portsize), but the size name must match
    ''' exactly rather than as a prefix.
    ''' </summary>
    Public Function GetPortDataFromPortSizeNType(ByVal PortType As String, ByVal portsize As String) As DataTable
        Dim sSqlStmt As String

        If PortType <> String.Empty Then
            sSqlStmt = "Select  PortSizeId,PortSize,Description,PortType,RatedPressure, PressureLineMaxFlow,ReturnLineMaxFlow,NominalID,Mounting,WithOring,withThroughBoltHoles, CavityName.CavityName"
            sSqlStmt += " From PortSize, PortType, CavityName"
            sSqlStmt += " Where PortSize.PortTypeID = PortType.PortTypeId   and PortSize.CavityFootprintName = CavityName.CavityNameID And PortType.PortTypeID IN(Select PortTypeID From PortType Where PortType = '" & EscapeSqlText(PortType) & "')"
        Else
            sSqlStmt = "Select  PortSizeId,PortSize,Description,RatedPressure,PressureLineMaxFlow,ReturnLineMaxFlow,NominalID,Mounting,WithOring,withThroughBoltHoles, PortType.PortType, CavityName.CavityName"
            sSqlStmt += " From PortSize, PortType, CavityName"
            sSqlStmt += " Where   PortSize.PortTypeID = PortType.PortTypeId  and  PortSize.CavityFootprintName = CavityName.CavityNameID"
        End If
        If portsize.Trim() <> String.Empty Then
            sSqlStmt = sSqlStmt & " and PortSize = '" & EscapeSqlText(portsize) & "'"
        End If
        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortSizeData")

    End Function

    ''' <summary>
    ''' All sizes of all types. The cavity name text is returned under the column name
    ''' CavityFootprintName, in place of the ID that PortSize stores in that column.
    ''' </summary>
    Public Function GetPortSizeData() As DataTable
        Dim sSqlStmt As String
        sSqlStmt = "Select PortSizeId,PortSize,Description,PortType,RatedPressure, PressureLineMaxFlow,ReturnLineMaxFlow, CavityName.CavityName as CavityFootprintName"
        sSqlStmt += " From PortSize, PortType, CavityName"
        sSqlStmt += " Where PortSize.PortTypeID = PortType.PortTypeId and PortSize.CavityFootprintName = CavityName.CavityNameID"
        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortSizeData")
    End Function
    ''' <summary>
    ''' Central table reader. It returns a DataTable named TableName, or Nothing when the query
    ''' raises OleDbException. Other exceptions propagate, such as the one raised once oConn is
    ''' Nothing. Because oConn is already open, Fill leaves it open afterwards.
    ''' </summary>
    Private Function FillUsingAdapterAndReturnDataTable(ByVal sqlselectCommand As String, ByVal TableName As String) As System.Data.DataTable
        Dim oTable As New System.Data.DataTable(TableName)

        Try
            Using oAdapter As New System.Data.OleDb.OleDbDataAdapter(sqlselectCommand, oConn)
                oAdapter.Fill(oTable)
            End Using
            Return oTable
        Catch oleDbException As System.Data.OleDb.OleDbException
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns an open reader on oConn, or Nothing on any exception. The caller must close it,
    ''' because no other command can run on oConn while the reader is open.
    ''' </summary>
    Private Function GetDataReaderReader(ByVal sqlCommandText As String) As OleDbDataReader
        Dim oComm As System.Data.OleDb.OleDbCommand
        Dim odataReader As OleDbDataReader

        Try
            oComm = New System.Data.OleDb.OleDbCommand(sqlCommandText, oConn)
            odataReader = oComm.ExecuteReader
            Return odataReader
        Catch ex As Exception
            Return Nothing
        Finally
            oComm = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns 0 when the property is missing or its category is NULL. GetPropertyUnits treats 0 as
    ''' "no unit".
    ''' </summary>
    Function GetPropertyUnitCategoryID(ByVal InternalName As String) As Integer

        Dim sqlCmdText As String
        sqlCmdText = "Select UnitCategory From PortProperty where InternalName ='" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Function GetDesignPropertyUnitCategoryID(ByVal InternalName As String) As Integer

        Dim sqlCmdText As String
        sqlCmdText = "Select UnitCategory From PortDesignProperty where InternalName ='" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Resolves the property's unit category by internal name, then asks HyDrawGenData for the
    ''' default unit of that category in UnitType. Category 0 returns an empty string without
    ''' calling HyDrawGenData.
    ''' </summary>
    Function GetPropertyUnits(ByVal InternalName As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As String
        Dim UnitCatID As Integer = GetPropertyUnitCategoryID(InternalName)
        If UnitCatID <> 0 Then
            Dim StrBaseUnit As String
            StrBaseUnit = mvarHyDrawGenData.GetDefaultUnit(UnitCatID, UnitType)
            Return StrBaseUnit
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Turns the property's data type ID into a type name with HyDrawGenData and compares it with
    ''' Currency, ignoring case; for example, CURRENCY or currency both give True.
    ''' </summary>
    Function IsPropertyCurencyType(ByVal InternalName As String) As Boolean
        Dim Currency As String = "Currency"

        Dim propDataTypeId = GetPropertyDataTypeID(InternalName)
        If mvarHyDrawGenData.GetPropertyTypeByID(propDataTypeId).ToLower = Currency.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same as GetPropertyUnits but reads the category from PortDesignProperty.
    ''' </summary>
    Function GetDesignPropertyUnits(ByVal InternalName As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As String
        Dim UnitCatID As Integer = GetDesignPropertyUnitCategoryID(InternalName)
        If UnitCatID <> 0 Then
            Dim StrBaseUnit As String
            StrBaseUnit = mvarHyDrawGenData.GetDefaultUnit(UnitCatID, UnitType)
            Return StrBaseUnit
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' The ID is appended unquoted. The String overload below matches on InternalName instead. Both
    ''' return an empty string when no row matches.
    ''' </summary>
    Function GetDesignPropertyDisplayName(ByVal PropertyID As Integer) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select DisplayName from PortDesignProperty Where PropertyID = " & PropertyID
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Function GetDesignPropertyDisplayName(ByVal OInternalName As String) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select DisplayName from PortDesignProperty Where InternalName = '" & EscapeSqlText(OInternalName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Function GetPropertyDisplayName(ByVal PropertyID As Integer) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select DisplayName from PortProperty Where PropertyID = " & PropertyID
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Same query as GetPortPropertyDisplayName; the name is passed through AddQuotes rather than
    ''' EscapeSqlText.
    ''' </summary>
    Function GetPropertyDisplayName(ByVal internalName As String) As String
        Dim sqlCmdText As String
        sqlCmdText = "Select DisplayName from PortProperty Where InternalName = " & AddQuotes(internalName)
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Function GetPortPropertyDisplayName(ByVal internalName As String) As String
        Dim sqlCmdText As String
        sqlCmdText = "Select DisplayName from PortProperty Where InternalName = " & AddQuotes(internalName)
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Returns the first PortSizeID with this size name across all types, converted to text, and
    ''' "0" when there is none. Callers that store the result in an Integer, such as UpdatePortData,
    ''' convert it back.
    ''' </summary>
    Function GetPortID(ByVal PortSize As String) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select PortSizeID from PortSize Where PortSize = " & AddQuotes(PortSize)
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Narrows the size lookup to one port type ID. Returns "0" when that pair is absent.
    ''' </summary>
    Function GetPortIDBySizeNTypeId(ByVal PortSize As String, ByVal portTipeID As Integer) As String

        Dim sqlCmdText As String
        sqlCmdText = "Select PortSizeID from PortSize Where PortSize = " & AddQuotes(PortSize)
        sqlCmdText = sqlCmdText & " And portTypeID = " & portTipeID
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
    End Function
    ''' <summary>
    ''' The type is resolved by name in a subquery. An unknown name makes the comparison match
    ''' nothing, and the result is "0".
    ''' </summary>
    Function GetPortIDFromSizeNType(ByVal portSize As String, ByVal portTipe As String) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select PortSizeID from PortSize Where PortSize = " & AddQuotes(portSize)
        sqlCmdText = sqlCmdText & " And PortTypeID = (Select PortTypeID From PortType Where PortType = " & AddQuotes(portTipe) & ")"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function

    ''' <summary>
    ''' Matches on display name. InsertPortProperty refuses a second row with the same display name.
    ''' Returns "0" when nothing matches.
    ''' </summary>
    Function GetPropertyID(ByVal DisplayName As String) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select PropertyID from PortProperty Where DisplayName = " & AddQuotes(DisplayName)
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Function GetDesignPropertyID(ByVal DisplayName As String) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select PropertyID from PortDesignProperty Where DisplayName = " & AddQuotes(DisplayName)
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Has a side effect: a non-blank cavity name missing from CavityName is inserted first, with
    ''' Category stored as DefinedBy, so the ID lookup that follows normally finds a row. A blank
    ''' name returns 0 and leaves the table untouched. cavity must not be Nothing, because Trim is
    ''' called on it.
    ''' </summary>
    Public Function GetCavityID(ByVal cavity As String, ByVal Category As String) As Integer
        Dim sqlCmdText As String
        If cavity.Trim() <> String.Empty Then
            Insertcavity(cavity, Category)
            sqlCmdText = "Select CavityNameID From CavityName Where CavityName = " & AddQuotes(cavity)
            Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        End If
        Return 0
    End Function
    Private Function GetNumberofDesignProperties() As Integer

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) From PortDesignProperty "

        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Row count of PortProperty. AddNewMandatoryProperties uses it as the SortKey of the first row
    ''' it appends.
    ''' </summary>
    Private Function GetNumberOfProperties() As Integer

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) From PortProperty "

        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Highest PropertyID. An empty table gives NULL, which the helper turns into 0. The Integer
    ''' result is narrowed to Short, so an ID above 32767 raises OverflowException in that
    ''' conversion.
    ''' </summary>
    Private Function GetPortMaxPropertyID() As Short

        Dim sqlCmdText As String
        sqlCmdText = "Select Max(PropertyID) from PortProperty"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Same as GetPortMaxPropertyID, for PortDesignProperty.
    ''' </summary>
    Private Function GetPortMaxDesignPropertyID() As Short

        Dim sqlCmdText As String
        sqlCmdText = "Select Max(PropertyID) from PortDesignProperty"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Returns 0 when no type has this name. InsertPortData and UpdatePortData use the 0 to create
    ''' the type first.
    ''' </summary>
    Public Function GetPortTypeID(ByVal portType As String) As Integer

        Dim sqlCmdText As String
        sqlCmdText = "Select PortTypeID From PortType Where PortType = " & AddQuotes(portType)
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Type ID of the first size with this name, as text; "0" when there is none.
    ''' </summary>
    Function GetPortTypeIDFromSize(ByVal PortSize As String) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select PortTypeID from PortSize Where PortSize = " & AddQuotes(PortSize)
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function

    ''' <summary>
    ''' When the size name belongs to more than one port type, the "=" subquery returns several rows
    ''' and the command fails. The result is then an empty string, the same as for an unknown size.
    ''' </summary>
    Function GetPortTypeFromSize(ByVal PortSize As String) As String


        Dim sqlCmdText As String
        sqlCmdText = "Select PortType from PortType Where PortTypeID = (Select PortTypeID from PortSize Where PortSize = " & AddQuotes(PortSize) & ")"
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function


    ''' <summary>
    ''' Val reads the leading number and ignores the rest: "12abc" gives 12. An empty string or
    ''' "abc" gives 0, which matches no row and yields an empty string.
    ''' </summary>
    Function GetPortType(ByVal PortTypeID As String) As String

        Dim sqlCmdText As String
        sqlCmdText = "Select PortType From PortType Where PortTypeID = " & Val(PortTypeID)
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Reads MandatoryItem for the property with this display name. A missing row, a NULL value or
    ''' a failed query all give False.
    ''' </summary>
    Public Function IsPortPropManadatory(ByVal propertyDisplayName As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select MandatoryItem from PortProperty where displayName='" & EscapeSqlText(propertyDisplayName) & "'"
        Return GetBooleanValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Counts the rows rather than fetching one, so duplicate display names still give True, and a
    ''' failed query gives 0 and so False.
    ''' </summary>
    Public Function isPortPropertyExists(ByVal displayName As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) From PortProperty Where DisplayName = '" & EscapeSqlText(displayName) & "'"
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else : Return True
        End If
    End Function
    ''' <summary>
    ''' Same count check keyed on InternalName. AddNewMandatoryProperties uses it to skip properties
    ''' that already exist.
    ''' </summary>
    Public Function isPortPropertyExistsByInternalName(ByVal InternalName As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) From PortProperty Where InternalName = '" & EscapeSqlText(InternalName) & "'"
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else : Return True
        End If
    End Function

    ''' <summary>
    ''' True if any port type has a size with this name.
    ''' </summary>
    Public Function isPortExists(ByVal PortSize As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) From PortSize Where PortSize = '" & EscapeSqlText(PortSize) & "'"
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else : Return True
        End If
    End Function
    ''' <summary>
    ''' Checks the size name within one port type ID. InsertPortData uses this to treat an existing
    ''' pair as already saved.
    ''' </summary>
    Public Function isPortExists(ByVal PortSize As String, ByVal portTipeId As Integer) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) From PortSize Where PortSize = '" & EscapeSqlText(PortSize) & "'"
        sqlCmdText = sqlCmdText & " And PortTypeId = " & portTipeId
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else : Return True
        End If
    End Function
    ''' <summary>
    ''' The type is resolved by name in a subquery, so an unknown type name gives a count of 0 and
    ''' False.
    ''' </summary>
    Public Function isPortExists(ByVal PortSize As String, ByVal portTipe As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) From PortSize Where PortSize = " & AddQuotes(PortSize)
        sqlCmdText = sqlCmdText & " And PortTypeID = (Select PortTypeID From PortType Where PortType = " & AddQuotes(portTipe) & ")"

        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else : Return True
        End If
    End Function
    Public Function isPortDesignPropertyExists(ByVal displayName As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) From PortDesignProperty Where DisplayName = '" & EscapeSqlText(displayName) & "'"
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else : Return True
        End If
    End Function
    ''' <summary>
    ''' Returns an empty string for an unknown ID, including 0, the value GetCavityID gives for a
    ''' blank name.
    ''' </summary>
    Public Function GetCavityByID(ByVal cavityID As Integer) As String

        Dim sqlCmdText As String
        sqlCmdText = "Select CavityName from CavityName Where CavityNameID = " & cavityID
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function

    ''' <summary>
    ''' Looks up by display name. The Integer overload below looks up by PropertyID; both return an
    ''' empty string on no match.
    ''' </summary>
    Public Function GetPropertyInternalName(ByVal DisplayName As String) As String

        Dim sqlCmdText As String
        sqlCmdText = "Select InternalName From PortProperty Where DisplayName = '" & EscapeSqlText(DisplayName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Public Function GetPropertyInternalName(ByVal PropertyID As Integer) As String

        Dim sqlCmdText As String
        sqlCmdText = "Select InternalName From PortProperty where PropertyID =" & PropertyID
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Public Function GetDesignPropertyInternalName(ByVal DisplayName As String) As String

        Dim sqlCmdText As String
        sqlCmdText = "Select InternalName From PortDesignProperty Where DisplayName = '" & EscapeSqlText(DisplayName) & "'"
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Public Function GetDesignPropertyInternalName(ByVal PropID As Integer) As String

        Dim sqlCmdText As String
        sqlCmdText = "Select InternalName From PortDesignProperty where PropertyID =" & PropID & ""
        Return GetStringValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    ''' <summary>
    ''' Existence check used by InsertPortType to avoid a duplicate type name.
    ''' </summary>
    Friend Function IsPortTypeExists(ByVal portType As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) from PortType Where PortType = " & AddQuotes(portType)
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Existence check used by Insertcavity, and so by GetCavityID, before a cavity is inserted.
    ''' </summary>
    Public Function IsCavityExists(ByVal cavityName As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) from CavityName Where CavityName = " & AddQuotes(cavityName)
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    Private Function IsPortSizeExists(ByVal portSize As String) As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) from PortSize Where PortSize = " & AddQuotes(portSize)
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Counts the sizes that refer to this type's ID. An unknown type resolves to ID 0, so the
    ''' count is then taken over sizes stored with type ID 0.
    ''' </summary>
    Friend Function IsPortTypeIsUsed(ByVal portType As String) As Boolean
        Dim portTypeID As Integer = GetPortTypeID(portType)

        Dim sqlCmdText As String
        sqlCmdText = "Select Count(*) from PortSize Where PortTypeID = " & portTypeID
        Dim pCount As Integer = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If pCount = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Collapses no row, NULL, a failed query and non-numeric results into 0. Nothing converts to
    ''' 0, and DBNull or unconvertible text throws and is caught. Callers therefore cannot tell a
    ''' stored 0 from a missing value.
    ''' </summary>
    Private Function GetIntegerValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Integer
        Dim oValue As Object
        oValue = GetValueUsingCommandExecuteScalar(sqlCommandText)

        Try
            Return Convert.ToInt32(oValue)
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' No row or a failed query gives Nothing, which maps to an empty string. A NULL column gives
    ''' DBNull, whose ToString is also empty.
    ''' </summary>
    Private Function GetStringValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As String
        Dim oValue As Object
        oValue = GetValueUsingCommandExecuteScalar(sqlCommandText)
        If oValue Is Nothing Then
            Return String.Empty
        Else
            Return oValue.ToString()
        End If

    End Function

    ''' <summary>
    ''' Nothing converts to False. DBNull or unconvertible text throws and is caught as False.
    ''' Numeric values convert as nonzero being True.
    ''' </summary>
    Private Function GetBooleanValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Boolean
        Dim oValue As Object
        oValue = GetValueUsingCommandExecuteScalar(sqlCommandText)

        Try
            Return Convert.ToBoolean(oValue)
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Runs the text on oConn outside any transaction and returns the first column of the first
    ''' row, or Nothing when there is no row. Every exception becomes Nothing. That includes the one
    ''' OleDb raises when a command without the transaction runs while a local transaction is
    ''' pending on oConn.
    ''' </summary>
    Private Function GetValueUsingCommandExecuteScalar(ByVal sqlCommandText As String) As Object
        Dim oComm As System.Data.OleDb.OleDbCommand
        Dim oValue As Object

        Try
            oComm = New System.Data.OleDb.OleDbCommand(sqlCommandText, oConn)
            oValue = oComm.ExecuteScalar
            Return oValue
        Catch ex As Exception
            Return Nothing
        Finally
            oComm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The existence check comes first, so False means either the name already exists or the insert
    ''' failed. InsertPortData and UpdatePortData ignore this result and read the ID again with
    ''' GetPortTypeID.
    ''' </summary>
    Public Function InsertPortType(ByVal portType As String) As Boolean

        Dim sqlCmdText As String

        sqlCmdText = "Insert Into PortType(PortType) values(" & AddQuotes(portType) & ")"
        If Not IsPortTypeExists(portType) Then
            Return TransactedCommandExicuteNonQuery(sqlCmdText)
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Category is stored as DefinedBy. False means the name already exists or the insert failed.
    ''' GetCavityID ignores the result and looks the ID up either way.
    ''' </summary>
    Public Function Insertcavity(ByVal cavityName As String, ByVal Category As String) As Boolean

        Dim sqlCmdText As String

        sqlCmdText = "Insert Into CavityName(CavityName,DefinedBy) Values(" & AddQuotes(cavityName) & "," & AddQuotes(Category) & ")"

        If Not IsCavityExists(cavityName) Then
            Return TransactedCommandExicuteNonQuery(sqlCmdText)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Finds the target row by size and type first. When that pair is absent it falls back to the
    ''' size name alone, so a size whose type is being changed is still found under its old type.
    ''' PortIndex 0 means no row was found, and False is returned without writing.
    ''' </summary>
    Public Function UpdatePortData(ByVal PortProperties As HyDrawSystem.ModelData, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As Boolean
        Dim PortSize As String = PortProperties.Item("PortSize").Value
        Dim Description As String = PortProperties.Item("Description").Value
        Dim PortType As String = PortProperties.Item("PortType").Value
        Dim PortIndex As Integer = GetPortIDFromSizeNType(PortSize, PortType)
        If PortIndex = 0 Then
            PortIndex = GetPortID(PortSize)
        End If

        Dim RatedPressure As String = PortProperties.Item("RatedPressure").Value
        Dim PressureLineMaxFlow As String = PortProperties.Item("PressureLineMaxFlow").Value
        Dim ReturnLineMaxFlow As String = PortProperties.Item("ReturnLineMaxFlow").Value
        ' Optional properties get defaults: Mounting Threaded, both flags False and NominalID 0.0.
        Dim Mounting As String = "Threaded"
        If (PortProperties.PropertyExists("Mounting")) Then
            Mounting = PortProperties.Item("Mounting").Value
        End If
        Dim WithOring As Boolean = False
        If (PortProperties.PropertyExists("WithOring")) Then
            WithOring = PortProperties.Item("WithOring").ValueToBoolean
        End If
        Dim WithThroughBoltHoles As Boolean = False
        If (PortProperties.PropertyExists("withThroughBoltHoles")) Then
            WithThroughBoltHoles = PortProperties.Item("withThroughBoltHoles").ValueToBoolean
        End If
        Dim NominalID As String = "0.0"
        If (PortProperties.PropertyExists("NominalID")) Then
            NominalID = PortProperties.Item("NominalID").Value
        End If

        ' The cavity name comes from CavityFootprintName, else from CavityName, else stays blank.
        ' A blank name leaves the stored cavity unchanged.
        Dim cavityName As String = String.Empty
        If (PortProperties.PropertyExists("CavityFootprintName")) Then
            cavityName = PortProperties.Item("CavityFootprintName").Value
        Else
            If (PortProperties.PropertyExists("CavityName")) Then
                cavityName = PortProperties.Item("CavityName").Value
            End If
        End If

        If PortIndex > 0 Then
            Return UpdatePortData(PortIndex, PortSize, Description, PortType, RatedPressure, PressureLineMaxFlow, ReturnLineMaxFlow, Mounting, NominalID, WithOring, WithThroughBoltHoles, unitType, cavityName)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Creates the port type when its name is unknown. Resolves the cavity, creating it under
    ''' Category, which defaults to the port type. Then rewrites every column of the PortSize row
    ''' whose PortSizeId is PortIndex. The True result only says that the statement ran.
    ''' </summary>
    Public Function UpdatePortData(ByVal PortIndex As Integer, ByVal portSize As String, ByVal description As String, ByVal portType As String, ByVal pressureRating As String, ByVal pressureLineFlow As String, ByVal returnLineFlow As String, ByVal Mounting As String, ByVal NominalID As String, ByVal withOring As Boolean, ByVal withThroughBoltHoles As Boolean, ByVal units As HyDrawSystem.Utilities.EnumUnitType, Optional ByVal cavityname As String = "", Optional ByVal Category As String = "") As Boolean

        Dim sSqlStmt As String
        Dim DecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim portTypeID As Integer = GetPortTypeID(portType)
        If portTypeID = 0 Then
            InsertPortType(portType)
            portTypeID = GetPortTypeID(portType)
        End If
        Dim cavityID As Integer
        If cavityname <> String.Empty Then
            If Category = String.Empty Then
                Category = portType
            End If
            cavityID = GetCavityID(cavityname, Category)
        Else
            cavityID = 0
        End If


        sSqlStmt = String.Empty
        ' Comma-decimal culture with SQL Server: dots are removed as group separators and commas
        ' become dots before the values are sent quoted; for example, "1.234,5" is sent as
        ' '1234.5'.
        If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            ReplaceCommaWithDot(pressureRating, pressureLineFlow, NominalID, returnLineFlow)

            sSqlStmt = "Update PortSize Set PortSize =" & AddQuotes(portSize) & ",Description =" & AddQuotes(description) & ",Mounting =" & AddQuotes(Mounting) & ",NominalID =" & AddQuotes(NominalID) & ",WithOring =" & GetBooleanValue(withOring) & ",withThroughBoltHoles =" & GetBooleanValue(withThroughBoltHoles) & ", "

            sSqlStmt = sSqlStmt & " PortTypeID = " & portTypeID & ",RatedPressure = " & AddQuotes(pressureRating) & ",PressureLineMaxFlow = " & AddQuotes(pressureLineFlow) & ",ReturnLineMaxFlow = " & AddQuotes(returnLineFlow)

        ElseIf DecimalSeparator = "," Then

            sSqlStmt = "Update PortSize Set PortSize =" & AddQuotes(portSize) & ",Description =" & AddQuotes(description) & ",Mounting =" & AddQuotes(Mounting) & ",NominalID =" & AddQuotes(NominalID) & ",WithOring =" & GetBooleanValue(withOring) & ",withThroughBoltHoles =" & GetBooleanValue(withThroughBoltHoles) & ", "

            sSqlStmt = sSqlStmt & " PortTypeID = " & portTypeID & ",RatedPressure = " & AddQuotes(pressureRating) & ",PressureLineMaxFlow = " & AddQuotes(pressureLineFlow) & ",ReturnLineMaxFlow = " & AddQuotes(returnLineFlow)
        Else
            sSqlStmt = "Update PortSize Set PortSize =" & AddQuotes(portSize) & ",Description =" & AddQuotes(description) & ",Mounting =" & AddQuotes(Mounting) & ",NominalID =" & FormatSqlNumber(NominalID) & ",WithOring =" & GetBooleanValue(withOring) & ",withThroughBoltHoles =" & GetBooleanValue(withThroughBoltHoles) & ", "

            sSqlStmt = sSqlStmt & " PortTypeID = " & portTypeID & ",RatedPressure = " & FormatSqlNumber(pressureRating) & ",PressureLineMaxFlow = " & FormatSqlNumber(pressureLineFlow) & ",ReturnLineMaxFlow = " & FormatSqlNumber(returnLineFlow)
        End If

        ' CavityFootprintName is written only when a cavity name was supplied, so a blank name
        ' keeps the row's current cavity.
        If cavityname <> String.Empty Then
            sSqlStmt = sSqlStmt & ",CavityFootprintName = " & cavityID
        End If
        sSqlStmt = sSqlStmt & " where PortSizeId =" & PortIndex

        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function
    ''' <summary>
    ''' Turns comma-decimal text into dot-decimal text by deleting every dot and then changing
    ''' commas to dots: "1.234,5" gives "1234.5" and "2,75" gives "2.75". Text already written with
    ''' a dot decimal, such as "2.75", becomes "275", so the inputs must be in comma form. Each
    ''' argument must not be Nothing.
    ''' </summary>
    Private Sub ReplaceCommaWithDot(ByRef pressureRating As String, ByRef pressureLineFlow As String, ByRef NominalId As String, ByRef returnLineFlow As String)

        pressureRating = pressureRating.Replace(".", "")
        pressureRating = pressureRating.Replace(",", ".")
        pressureLineFlow = pressureLineFlow.Replace(".", "")
        pressureLineFlow = pressureLineFlow.Replace(",", ".")
        NominalId = NominalId.Replace(".", "")
        NominalId = NominalId.Replace(",", ".")
        returnLineFlow = returnLineFlow.Replace(".", "")
        returnLineFlow = returnLineFlow.Replace(",", ".")
    End Sub
    ''' <summary>
    ''' Reads the port from ModelData and passes it to InsertPortData. A missing PortType shows a
    ''' warning and returns the default False. Unlike the update path, the cavity is read only from
    ''' CavityName.
    ''' </summary>
    Public Function SavePortDataToLibrary(ByVal portData As HyDrawSystem.ModelData, ByVal units As HyDrawSystem.Utilities.EnumUnitType) As Boolean

        If Not portData.PropertyExists("PortType") Then
            MsgBox(oResManager.GetString("PortTypeDoesnotExistsInTheLibrary"), 48, oResManager.GetString("SaveToLibrary"))
            Exit Function
        End If
        Dim PortType As String = portData.Item("PortType").Value
        Dim PortSize As String = portData.Item("PortSize").Value
        Dim Description As String = portData.Item("Description").Value
        Dim RatedPressure As String = portData.Item("RatedPressure").Value
        Dim PressureLineMaxFlow As String = portData.Item("PressureLineMaxFlow").Value
        Dim ReturnLineMaxFlow As String = portData.Item("ReturnLineMaxFlow").Value
        Dim cavityName As String = portData.Item("CavityName").Value
        Dim Mounting As String = "Threaded"
        If (portData.PropertyExists("Mounting")) Then
            Mounting = portData.Item("Mounting").Value
        End If
        Dim WithOring As Boolean = False
        If (portData.PropertyExists("WithOring")) Then
            WithOring = portData.Item("WithOring").ValueToBoolean
        End If
        Dim WithThroughBoltHoles As Boolean = False
        If (portData.PropertyExists("withThroughBoltHoles")) Then
            WithThroughBoltHoles = portData.Item("withThroughBoltHoles").ValueToBoolean
        End If
        Dim NominalID As String = "0.0"
        If (portData.PropertyExists("NominalID")) Then
            NominalID = portData.Item("NominalID").Value
        End If
        ' InsertPortData returns True without writing when the size already exists for this type,
        ' so saving a port that is already in the library does not update it.
        Return InsertPortData(PortSize, Description, PortType, RatedPressure, PressureLineMaxFlow, ReturnLineMaxFlow, Mounting, NominalID, WithOring, WithThroughBoltHoles, units, cavityName)

    End Function
    ''' <summary>
    ''' Inserts one PortSize row and creates the port type when needed. If the type exists and
    ''' already has this size, the method returns True and writes nothing. The cavity is resolved
    ''' with the port type as its category.
    ''' </summary>
    Public Function InsertPortData(ByVal portSize As String, ByVal description As String, ByVal portType As String, ByVal pressureRating As String, ByVal pressureLineFlow As String, ByVal returnLineFlow As String, ByVal Mounting As String, ByVal NominalID As String, ByVal WithOring As Boolean, ByVal withThroughBoltHoles As Boolean, ByVal units As HyDrawSystem.Utilities.EnumUnitType, Optional ByVal cavityname As String = "") As Boolean

        Dim PortTypeID As Integer

        PortTypeID = GetPortTypeID(portType)
        ' A newly created type cannot have sizes yet, so the duplicate check is needed only in the
        ' Else branch.
        If PortTypeID = 0 Then
            InsertPortType(portType)
            PortTypeID = GetPortTypeID(portType)
            'if Porttype exists then check for porttype combination
        Else
            If isPortExists(portSize, PortTypeID) Then
                Return True
            End If
        End If
        ' A blank cavity name gives ID 0. Further down it also leaves the CavityFootprintName
        ' column out of the statement.
        Dim cavityID As Integer = GetCavityID(cavityname, portType)

        Dim sSqlStmt As String
        sSqlStmt = String.Empty

        ' The column list here and the Values list below must stay in the same order. The optional
        ' eleventh column is added to both lists or to neither.
        sSqlStmt = " Insert into PortSize ( PortSize, Description, PortTypeID, RatedPressure, PressureLineMaxFlow, ReturnLineMaxFlow, Mounting, NominalID, WithOring, withThroughBoltHoles"
        If cavityname <> String.Empty Then
            sSqlStmt = sSqlStmt & ",CavityFootprintName)"
        Else
            sSqlStmt = sSqlStmt & ")"
        End If
        ' Blank numbers become "0": assigning 0.0 or 0 to a String gives the text 0, so no numeric
        ' field is sent empty.
        If (pressureRating = String.Empty) Then
            pressureRating = 0.0
        End If
        If (pressureLineFlow = String.Empty) Then
            pressureLineFlow = 0.0
        End If
        If (returnLineFlow = String.Empty) Then
            returnLineFlow = 0.0
        End If
        If NominalID = String.Empty Then
            NominalID = 0
        End If
        ' Same three culture branches as UpdatePortData, chosen by the decimal separator and by
        ' UseSQLLibrary.
        If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            ReplaceCommaWithDot(pressureRating, pressureLineFlow, NominalID, returnLineFlow)
            sSqlStmt = sSqlStmt & " Values(" & AddQuotes(portSize) & "," & AddQuotes(description) & "," & PortTypeID & "," & AddQuotes(pressureRating) & "," & AddQuotes(pressureLineFlow) & "," & AddQuotes(returnLineFlow) & "," & AddQuotes(Mounting) & "," & AddQuotes(NominalID) & "," & GetBooleanValue(WithOring) & "," & GetBooleanValue(withThroughBoltHoles)

        ElseIf CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            sSqlStmt = sSqlStmt & " Values(" & AddQuotes(portSize) & "," & AddQuotes(description) & "," & PortTypeID & "," & AddQuotes(pressureRating) & "," & AddQuotes(pressureLineFlow) & "," & AddQuotes(returnLineFlow) & "," & AddQuotes(Mounting) & "," & AddQuotes(NominalID) & "," & GetBooleanValue(WithOring) & "," & GetBooleanValue(withThroughBoltHoles)
        Else
            sSqlStmt = sSqlStmt & " Values(" & AddQuotes(portSize) & "," & AddQuotes(description) & "," & PortTypeID & "," & FormatSqlNumber(pressureRating) & "," & FormatSqlNumber(pressureLineFlow) & "," & FormatSqlNumber(returnLineFlow) & "," & AddQuotes(Mounting) & "," & FormatSqlNumber(NominalID) & "," & GetBooleanValue(WithOring) & "," & GetBooleanValue(withThroughBoltHoles)
        End If

        If cavityname <> String.Empty Then
            sSqlStmt = sSqlStmt & "," & cavityID & ")"
        Else
            sSqlStmt = sSqlStmt & ")"
        End If
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function
    Public Function DeletePortSize(ByVal portSizeID As Integer) As Boolean
        Dim sSqlStmt As String
        sSqlStmt = "Delete From PortSize Where PortSizeID =" & portSizeID
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function

    ''' <summary>
    ''' Refuses a display name already present in PortDesignProperty. The internal name is built
    ''' from the highest PropertyID, not the row count: with a highest ID of 7 it becomes
    ''' DesignProperty8, because + is evaluated before &amp;. Data type and unit category are stored
    ''' exactly as given.
    ''' </summary>
    Public Function InsertPortDesignProperty(ByVal DisplayName As String, ByVal dataType As Integer, ByVal UnitId As Integer, ByVal isDisplay As Boolean) As Boolean

        If isPortDesignPropertyExists(DisplayName) Then Return False

        Dim sSqlStmt As String

        Dim Internalname As String = "DesignProperty" & GetPortMaxDesignPropertyID() + 1

        sSqlStmt = "Insert Into PortDesignProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & AddQuotes(Internalname) & "," & AddQuotes(DisplayName) & "," & dataType & "," & UnitId & "," & GetBooleanValue(isDisplay) & ")"


        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function
    ''' <summary>
    ''' Adds a placeholder design property with data type 1, unit category 0 and display off. Its
    ''' display name is the DesignProperty resource text plus the same number as the internal name,
    ''' for example " 8" when the highest ID is 7. Returns that display name, or an empty string if
    ''' the insert failed. The highest ID is read twice; both reads give the same value unless
    ''' another writer inserts in between.
    ''' </summary>
    Public Function InsertPortDesignProperty() As String

        Dim sSqlStmt As String

        Dim Internalname As String = "DesignProperty" & GetPortMaxDesignPropertyID() + 1
        Dim DisplayName = oResManager.GetString("DesignProperty") & " " & GetPortMaxDesignPropertyID() + 1

        sSqlStmt = "Insert Into PortDesignProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & AddQuotes(Internalname) & "," & AddQuotes(DisplayName) & "," & 1 & "," & 0 & "," & GetBooleanValue(False) & ")"
        If TransactedCommandExicuteNonQuery(sSqlStmt) Then
            Return DisplayName
        Else
            Return String.Empty
        End If


    End Function

    ''' <summary>
    ''' Same as InsertPortDesignProperty for PortProperty: the display name is refused if present,
    ''' and the internal name is PortProperty followed by the highest PropertyID plus one.
    ''' </summary>
    Public Function InsertPortProperty(ByVal DisplayName As String, ByVal dataType As Integer, ByVal UnitId As Integer, ByVal isDisplay As Boolean) As Boolean

        If isPortPropertyExists(DisplayName) Then Return False

        Dim sSqlStmt As String

        Dim Internalname As String = "PortProperty" & GetPortMaxPropertyID() + 1

        sSqlStmt = "Insert Into PortProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & AddQuotes(Internalname) & "," & AddQuotes(DisplayName) & "," & dataType & "," & UnitId & "," & GetBooleanValue(isDisplay) & ")"


        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function
    ''' <summary>
    ''' Placeholder port property built like the design one: data type 1, unit category 0, display
    ''' off. Returns the localized name, or an empty string on failure.
    ''' </summary>
    Public Function InsertPortProperty() As String

        Dim sSqlStmt As String

        Dim Internalname As String = "PortProperty" & GetPortMaxPropertyID() + 1
        Dim DisplayName = oResManager.GetString("PortProperty") & " " & GetPortMaxPropertyID() + 1

        sSqlStmt = "Insert Into PortProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & AddQuotes(Internalname) & "," & AddQuotes(DisplayName) & "," & 1 & "," & 0 & "," & GetBooleanValue(False) & ")"
        If TransactedCommandExicuteNonQuery(sSqlStmt) Then
            Return DisplayName
        Else
            Return String.Empty
        End If

    End Function


    ''' <summary>
    ''' Deletes by display name. Display-property rows that refer to this property are not touched
    ''' here.
    ''' </summary>
    Public Function DeletePortProperty(ByVal DisplayName As String) As Boolean
        Dim sSqlStmt As String
        sSqlStmt = "Delete From PortProperty Where DisplayName = " & AddQuotes(DisplayName)
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function
    Friend Function DeletePortType(ByVal portType As String) As Boolean
        Dim sSqlStmt As String
        sSqlStmt = "Delete From PortType Where PortType = " & AddQuotes(portType)
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function

    Public Function DeletePortDesignProperty(ByVal DisplayName As String) As Boolean
        Dim sSqlStmt As String
        sSqlStmt = "Delete From PortDesignProperty Where DisplayName = " & AddQuotes(DisplayName)
        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function

    ''' <summary>
    ''' Keyed on InternalName, which stays fixed while the display name, data type, unit category
    ''' and display flag change. Lookups by internal name therefore keep working after a rename.
    ''' </summary>
    Public Function UpdatePortDesignProperty(ByVal InternalName As String, ByVal DisplayName As String, ByVal dataType As Integer, ByVal UnitCategoryId As Integer, ByVal isDisplay As Boolean) As Boolean

        Dim sSqlStmt As String
        sSqlStmt = "Update PortDesignProperty Set DisplayName = " & AddQuotes(DisplayName) & ", PropertydataType = " & dataType & ",UnitCategory = " & UnitCategoryId & ",DisplayProperty = " & GetBooleanValue(isDisplay) & " Where InternalName = " & AddQuotes(InternalName)
        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function
    ''' <summary>
    ''' Stores the position that GetDesignProperties sorts by.
    ''' </summary>
    Public Function UpdatePortDesignPropertySortKey(ByVal InternalName As String, ByVal sortKey As Integer) As Boolean

        Dim sSqlStmt As String
        sSqlStmt = "Update PortDesignProperty Set sortKey = " & sortKey & " Where InternalName = " & AddQuotes(InternalName)
        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function
    Public Function UpdatePortPropertySortKey(ByVal InternalName As String, ByVal sortKey As Integer) As Boolean

        Dim sSqlStmt As String
        sSqlStmt = "Update PortProperty Set sortKey = " & sortKey & " Where InternalName = " & AddQuotes(InternalName)
        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function

    ''' <summary>
    ''' A blank displayName leaves the SET clause empty. The statement then fails to parse, the
    ''' method returns False, and nothing changes.
    ''' </summary>
    Public Function UpdatePropertyDisplayName(ByVal internalName As String, ByVal displayName As String) As Boolean
        Dim sSqlStmt As String
        sSqlStmt = "Update PortProperty Set "

        If displayName <> String.Empty Then
            sSqlStmt = sSqlStmt & "DisplayName = '" & EscapeSqlText(displayName) & "' "
        End If

        sSqlStmt = sSqlStmt & " Where InternalName = '" & EscapeSqlText(internalName) & "'"

        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function
    ''' <summary>
    ''' Renames a display property found by internal name; the Integer overload further down finds
    ''' it by PropertyID. Declared without a return type, so the Boolean result comes back as
    ''' Object.
    ''' </summary>
    Function UpdateDisplayProperty(ByVal Name As String, ByVal internalName As String)
        Dim sSqlStmt As String
        sSqlStmt = "Update PortDisplayProperties Set DisplayName =" & AddQuotes(Name) & " where InternalName = '" & EscapeSqlText(internalName) & "'"
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function
    ''' <summary>
    ''' Same behaviour as UpdatePropertyDisplayName for PortDesignProperty, including the False
    ''' result for a blank name.
    ''' </summary>
    Public Function UpdateDesignPropertyDisplayName(ByVal internalName As String, ByVal displayName As String) As Boolean
        Dim sSqlStmt As String
        sSqlStmt = "Update PortDesignProperty Set "

        If displayName <> String.Empty Then
            sSqlStmt = sSqlStmt & "DisplayName = '" & EscapeSqlText(displayName) & "' "
        End If

        sSqlStmt = sSqlStmt & " Where InternalName = '" & EscapeSqlText(internalName) & "'"

        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function
    ''' <summary>
    ''' Same as UpdatePortDesignProperty for PortProperty, keyed on InternalName.
    ''' </summary>
    Public Function UpdatePortProperty(ByVal InternalName As String, ByVal DisplayName As String, ByVal dataType As Integer, ByVal UnitCategoryId As Integer, ByVal isDisplay As Boolean) As Boolean

        Dim sSqlStmt As String
        sSqlStmt = "Update PortProperty Set DisplayName = " & AddQuotes(DisplayName) & ", PropertydataType = " & dataType & ",UnitCategory = " & UnitCategoryId & ",DisplayProperty = " & GetBooleanValue(isDisplay) & " Where InternalName = " & AddQuotes(InternalName)
        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function

    ''' <summary>
    ''' Runs the statement inside the caller's transaction and neither commits nor rolls back; the
    ''' caller decides. Only OleDbException becomes False, and other exceptions reach the caller.
    ''' </summary>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal oledbtrans As OleDb.OleDbTransaction) As Boolean
        Dim oComm As System.Data.OleDb.OleDbCommand
        Try
            oComm = New System.Data.OleDb.OleDbCommand(sqlCommandText, oConn)
            oComm.Transaction = oledbtrans
            oComm.ExecuteNonQuery()
            Return True
        Catch oleDbEx As System.Data.OleDb.OleDbException
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Runs one statement in its own transaction: commit on success, rollback and False on
    ''' OleDbException, False if BeginTransaction fails. Other exception types reach the caller.
    ''' True means the statement ran without error. The affected row count is not checked, so an
    ''' UPDATE or DELETE that matches no row still returns True.
    ''' </summary>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String) As Boolean

        Dim oledbtrans As System.Data.OleDb.OleDbTransaction = Nothing
        Dim oComm As System.Data.OleDb.OleDbCommand

        Try
            ' OLE DB allows one local transaction per connection. Called while another is pending
            ' on oConn, BeginTransaction throws InvalidOperationException, and False is returned.
            oledbtrans = oConn.BeginTransaction
        Catch ex As Exception
            Return False
        End Try
        ' Finally disposes the transaction on every path. If an exception other than
        ' OleDbException escapes, the transaction is disposed without Commit, which rolls it back.
        Try
            oComm = New System.Data.OleDb.OleDbCommand(sqlCommandText, oConn)
            oComm.Transaction = oledbtrans
            oComm.ExecuteNonQuery()
            oledbtrans.Commit()
            Return True
        Catch oleDbEx As System.Data.OleDb.OleDbException
            oledbtrans.Rollback()
            Return False
        Finally
            oledbtrans.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Used by the schema upgrade methods. They begin one transaction and pass it to every step, so
    ''' a single failed step can roll all of them back.
    ''' </summary>
    Private Function CommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal oledbtrans As OleDb.OleDbTransaction) As Boolean
        Dim oComm As System.Data.OleDb.OleDbCommand
        Try
            oComm = New System.Data.OleDb.OleDbCommand(sqlCommandText, oConn)
            oComm.Transaction = oledbtrans
            oComm.ExecuteNonQuery()
            Return True
        Catch oleDbEx As System.Data.OleDb.OleDbException
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Turns every PortDesignProperty row into a PropertySpec that is hidden and has an empty
    ''' value. A numeric property gets its default unit for unitType appended in braces; for
    ''' example, Bore with unit mm becomes "Bore {mm}". A blank unit leaves the name plain.
    ''' </summary>
    Public Function GetPortDesignProperties(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties

        Dim sSqlStmt As String
        sSqlStmt = "Select * From PortDesignProperty"
        Dim oDatatable1 As DataTable
        oDatatable1 = FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortDesignProperties")

        Dim propertiesList As New HyDrawSystem.Properties
        For Index As Integer = 0 To oDatatable1.Rows.Count - 1
            Dim property1 As New HyDrawSystem.PropertySpec
            property1.InternalName = CStr(oDatatable1.Rows(Index).Item("InternalName"))
            ' DisplayProperty and PropertyDataType are assigned by implicit conversion, and
            ' SortKey through CInt. A NULL in any of them throws, and with no Try here the
            ' exception reaches the caller.
            property1.Displayable = oDatatable1.Rows(Index).Item("DisplayProperty")
            property1.Visible = False
            property1.SortKey = CInt(oDatatable1.Rows(Index).Item("SortKey"))
            property1.Value = String.Empty
            property1.Datatype = oDatatable1.Rows(Index).Item("PropertyDataType")
            If property1.Datatype = HyDrawSystem.PropertySpec.EnumDataType.Numeric Then
                Dim intunitCatID As Integer
                intunitCatID = CInt(oDatatable1.Rows(Index).Item("UnitCategory"))
                Dim BaseUnit As String = mvarHyDrawGenData.GetDefaultUnit(intunitCatID, unitType)
                If BaseUnit.Trim = String.Empty Then
                    property1.Name = oDatatable1.Rows(Index).Item("DisplayName")
                Else
                    property1.Name = oDatatable1.Rows(Index).Item("DisplayName") & " {" & BaseUnit & "}"
                End If

            Else
                property1.Name = oDatatable1.Rows(Index).Item("DisplayName")
            End If

            propertiesList.AddProperty(property1)
            property1 = Nothing
        Next
        Return propertiesList
    End Function
    ''' <summary>
    ''' Same rows as GetPortDesignProperties, but each spec keeps its unit category and the display
    ''' name gets no unit. Any exception, including a failed query, makes the method return Nothing.
    ''' </summary>
    Public Function GetPortDesignPropertiesInsertSymbol(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties
        Try
            Dim sSqlStmt As String
            sSqlStmt = "Select * From PortDesignProperty"
            Dim oDatatable1 As DataTable
            oDatatable1 = FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortDesignProperties")


            Dim propertiesList As New HyDrawSystem.Properties
            For Index As Integer = 0 To oDatatable1.Rows.Count - 1
                Dim property1 As New HyDrawSystem.PropertySpec
                property1.InternalName = CStr(oDatatable1.Rows(Index).Item("InternalName"))
                property1.Displayable = oDatatable1.Rows(Index).Item("DisplayProperty")
                property1.Visible = False
                property1.SortKey = CInt(oDatatable1.Rows(Index).Item("SortKey"))
                property1.Value = String.Empty
                property1.Datatype = oDatatable1.Rows(Index).Item("PropertyDataType")
                property1.UnitCategory = oDatatable1.Rows(Index).Item("UnitCategory")
                property1.Name = oDatatable1.Rows(Index).Item("DisplayName")

                propertiesList.AddProperty(property1)
                property1 = Nothing
            Next
            Return propertiesList
        Catch ex As Exception
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Numeric port properties keep the plain display name here, with no unit suffix. Logical
    ''' properties start with the localized No as their value, and all others with an empty value.
    ''' Any exception makes the method return Nothing.
    ''' </summary>
    Public Function GetPortProperties(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties
        Try
            Dim strSqlStmt As String
            strSqlStmt = "Select * From PortProperty"
            Dim dtbPortProperties As DataTable
            dtbPortProperties = FillUsingAdapterAndReturnDataTable(strSqlStmt, "PortProperties")


            Dim propertiesList As New HyDrawSystem.Properties
            For iIndex As Integer = 0 To dtbPortProperties.Rows.Count - 1
                Dim propertyPort As New HyDrawSystem.PropertySpec
                propertyPort.InternalName = CStr(dtbPortProperties.Rows(iIndex).Item("InternalName"))
                propertyPort.Displayable = dtbPortProperties.Rows(iIndex).Item("DisplayProperty")
                propertyPort.Visible = False
                propertyPort.SortKey = CInt(dtbPortProperties.Rows(iIndex).Item("SortKey"))
                propertyPort.Datatype = dtbPortProperties.Rows(iIndex).Item("PropertyDataType")
                propertyPort.Value = String.Empty
                If propertyPort.Datatype = HyDrawSystem.PropertySpec.EnumDataType.Numeric Then
                    Dim intunitCatID As Integer
                    intunitCatID = CInt(dtbPortProperties.Rows(iIndex).Item("UnitCategory"))
                    Dim strBaseUnit As String = mvarHyDrawGenData.GetDefaultUnit(intunitCatID, unitType)
                    If strBaseUnit.Trim = String.Empty Then
                        propertyPort.Name = dtbPortProperties.Rows(iIndex).Item("DisplayName")
                    Else
                        propertyPort.Name = dtbPortProperties.Rows(iIndex).Item("DisplayName")
                    End If
                ElseIf propertyPort.Datatype = HyDrawSystem.PropertySpec.EnumDataType.Logical Then
                    propertyPort.Name = dtbPortProperties.Rows(iIndex).Item("DisplayName")
                    propertyPort.Value = oResManager.GetString("No")
                Else
                    propertyPort.Name = dtbPortProperties.Rows(iIndex).Item("DisplayName")
                End If
                propertiesList.AddProperty(propertyPort)
                propertyPort = Nothing
            Next
            Return propertiesList
        Catch ex As Exception
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Same rows as GetPortProperties, but each spec keeps its unit category, every value starts
    ''' empty, and every name is the plain display name.
    ''' </summary>
    Public Function GetPortPropertiesInsertSymbol(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties
        Try
            Dim strSqlStmt As String
            strSqlStmt = "Select * From PortProperty"
            Dim dtbPortProperties As DataTable
            dtbPortProperties = FillUsingAdapterAndReturnDataTable(strSqlStmt, "PortProperties")

            Dim propertiesList As New HyDrawSystem.Properties
            For iIndex As Integer = 0 To dtbPortProperties.Rows.Count - 1
                Dim propertyPort As New HyDrawSystem.PropertySpec
                propertyPort.InternalName = CStr(dtbPortProperties.Rows(iIndex).Item("InternalName"))
                propertyPort.Displayable = dtbPortProperties.Rows(iIndex).Item("DisplayProperty")
                propertyPort.Visible = False
                propertyPort.SortKey = CInt(dtbPortProperties.Rows(iIndex).Item("SortKey"))
                propertyPort.Datatype = dtbPortProperties.Rows(iIndex).Item("PropertyDataType")
                propertyPort.UnitCategory = dtbPortProperties.Rows(iIndex).Item("UnitCategory")
                propertyPort.Name = dtbPortProperties.Rows(iIndex).Item("DisplayName")
                propertyPort.Value = String.Empty
                propertiesList.AddProperty(propertyPort)
                propertyPort = Nothing
            Next
            Return propertiesList
        Catch ex As Exception
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' Array form of the design property list. The array grows by one element per row with ReDim
    ''' Preserve, so it stays Nothing when there are no rows. counter is Int16, so more than 32767
    ''' rows overflow.
    ''' </summary>
    Public Function GetPortDesignProperties_WCF(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.PropertySpec()

        Dim sSqlStmt As String
        sSqlStmt = "Select * From PortDesignProperty"
        Dim oDatatable1 As DataTable
        oDatatable1 = FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortDesignProperties")

        Dim propsArray() As HyDrawSystem.PropertySpec = Nothing
        Dim counter As Int16 = 0


        For Index As Integer = 0 To oDatatable1.Rows.Count - 1
            Dim property1 As New HyDrawSystem.PropertySpec
            property1.InternalName = CStr(oDatatable1.Rows(Index).Item("InternalName"))
            property1.Displayable = oDatatable1.Rows(Index).Item("DisplayProperty")
            property1.Visible = False
            property1.SortKey = CInt(oDatatable1.Rows(Index).Item("SortKey"))
            property1.Value = String.Empty
            property1.Datatype = oDatatable1.Rows(Index).Item("PropertyDataType")
            property1.UnitCategory = oDatatable1.Rows(Index).Item("UnitCategory")
            property1.Name = oDatatable1.Rows(Index).Item("DisplayName")

            ReDim Preserve propsArray(counter)
            propsArray(counter) = property1
            counter = counter + 1
            property1 = Nothing
        Next

        Return propsArray
    End Function
    ''' <summary>
    ''' Same shape as GetPortDesignProperties_WCF, built from PortProperty. The row count and the
    ''' final array length are passed to ComponentData.Log.
    ''' </summary>
    Public Function GetPortPropertiesWCF(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.PropertySpec()
        ComponentData.Log("GetPortPropertiesWCF")
        Dim sSqlStmt As String
        sSqlStmt = "Select * From PortProperty"
        Dim oDatatable1 As DataTable
        oDatatable1 = FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortProperties")
        ComponentData.Log("GetPortPropertiesWCF " & oDatatable1.Rows.Count)
        Dim propsArray() As HyDrawSystem.PropertySpec = Nothing
        Dim counter As Int16 = 0

        For Index As Integer = 0 To oDatatable1.Rows.Count - 1
            Dim property1 As New HyDrawSystem.PropertySpec
            property1.InternalName = CStr(oDatatable1.Rows(Index).Item("InternalName"))
            property1.Displayable = oDatatable1.Rows(Index).Item("DisplayProperty")
            property1.Visible = False
            property1.SortKey = CInt(oDatatable1.Rows(Index).Item("SortKey"))
            property1.Datatype = oDatatable1.Rows(Index).Item("PropertyDataType")
            property1.UnitCategory = oDatatable1.Rows(Index).Item("UnitCategory")
            property1.Name = oDatatable1.Rows(Index).Item("DisplayName")
            property1.Value = String.Empty

            ReDim Preserve propsArray(counter)
            propsArray(counter) = property1
            counter = counter + 1
            property1 = Nothing
        Next
        ComponentData.Log("GetPortPropertiesWCF " & propsArray.Length)
        Return propsArray
    End Function
    ''' <summary>
    ''' Same rows and fields as GetPortPropertiesWCF; only the logging differs.
    ''' </summary>
    Public Function GetPortPropertiesInsertSymbolWCF(ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.PropertySpec()

        Dim sSqlStmt As String
        sSqlStmt = "Select * From PortProperty"
        Dim oDatatable1 As DataTable
        oDatatable1 = FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortProperties")

        Dim propsArray() As HyDrawSystem.PropertySpec = Nothing
        Dim counter As Int16 = 0


        For Index As Integer = 0 To oDatatable1.Rows.Count - 1
            Dim property1 As New HyDrawSystem.PropertySpec
            property1.InternalName = CStr(oDatatable1.Rows(Index).Item("InternalName"))
            property1.Displayable = oDatatable1.Rows(Index).Item("DisplayProperty")
            property1.Visible = False
            property1.SortKey = CInt(oDatatable1.Rows(Index).Item("SortKey"))
            property1.Datatype = oDatatable1.Rows(Index).Item("PropertyDataType")
            property1.UnitCategory = oDatatable1.Rows(Index).Item("UnitCategory")
            property1.Name = oDatatable1.Rows(Index).Item("DisplayName")
            property1.Value = String.Empty

            ReDim Preserve propsArray(counter)
            propsArray(counter) = property1
            counter = counter + 1
            property1 = Nothing
        Next

        Return propsArray

    End Function

    ''' <summary>
    ''' Rebuilds a ModelData from the array and follows the same path as SavePortDataToLibrary. The
    ''' one difference is that a missing PortType returns False without showing a message.
    ''' </summary>
    Public Function SavePortDataToLibraryWCF(ByVal PropsArray() As HyDrawSystem.PropertySpec, ByVal units As HyDrawSystem.Utilities.EnumUnitType) As Boolean
        Dim portData As New HyDrawSystem.ModelData

        For i As Int16 = 0 To PropsArray.Length - 1
            portData.AddProperty(PropsArray(i))
        Next
        If Not portData.PropertyExists("PortType") Then
            Return (False)
        End If
        Dim PortType As String = portData.Item("PortType").Value
        Dim PortSize As String = portData.Item("PortSize").Value
        Dim Description As String = portData.Item("Description").Value
        Dim RatedPressure As String = portData.Item("RatedPressure").Value
        Dim PressureLineMaxFlow As String = portData.Item("PressureLineMaxFlow").Value
        Dim ReturnLineMaxFlow As String = portData.Item("ReturnLineMaxFlow").Value
        Dim cavityName As String = portData.Item("CavityName").Value


        Dim Mounting As String = "Threaded"
        If (portData.PropertyExists("Mounting")) Then
            Mounting = portData.Item("Mounting").Value
        End If
        Dim WithOring As Boolean = False
        If (portData.PropertyExists("WithOring")) Then
            WithOring = portData.Item("WithOring").ValueToBoolean
        End If
        Dim WithThroughBoltHoles As Boolean = False
        If (portData.PropertyExists("withThroughBoltHoles")) Then
            WithThroughBoltHoles = portData.Item("withThroughBoltHoles").ValueToBoolean
        End If
        Dim NominalID As String = "0.0"
        If (portData.PropertyExists("NominalID")) Then
            NominalID = portData.Item("NominalID").Value
        End If
        Return InsertPortData(PortSize, Description, PortType, RatedPressure, PressureLineMaxFlow, ReturnLineMaxFlow, Mounting, NominalID, WithOring, WithThroughBoltHoles, units, cavityName)
    End Function
    ''' <summary>
    ''' Looks up the row by size and type only, with no fallback to size alone, so PortIndex is 0
    ''' when nothing matches. A cavity name in the data is passed on, as in UpdatePortData.
    ''' </summary>
    Public Function UpdatePortDataWCF(ByVal PropsArray() As HyDrawSystem.PropertySpec, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As Boolean


        ' The array is loaded into a ModelData so that the properties can be read by name, as in
        ' the ModelData overload.
        Dim portData As New HyDrawSystem.ModelData
        For i As Int16 = 0 To PropsArray.Length - 1
            portData.AddProperty(PropsArray(i))
        Next


        Dim PortSize As String = portData.Item("PortSize").Value
        Dim Description As String = portData.Item("Description").Value
        Dim PortType As String = portData.Item("PortType").Value
        Dim PortIndex As Integer = GetPortIDFromSizeNType(PortSize, PortType)

        Dim RatedPressure As String = portData.Item("RatedPressure").Value
        Dim PressureLineMaxFlow As String = portData.Item("PressureLineMaxFlow").Value
        Dim ReturnLineMaxFlow As String = portData.Item("ReturnLineMaxFlow").Value
        Dim cavityName As String = String.Empty
        If (portData.PropertyExists("CavityFootprintName")) Then
            cavityName = portData.Item("CavityFootprintName").Value
        Else
            If (portData.PropertyExists("CavityName")) Then
                cavityName = portData.Item("CavityName").Value
            End If
        End If
        Dim Mounting As String = "Threaded"
        If (portData.PropertyExists("Mounting")) Then
            Mounting = portData.Item("Mounting").Value
        End If
        Dim WithOring As Boolean = False
        If (portData.PropertyExists("WithOring")) Then
            WithOring = portData.Item("WithOring").ValueToBoolean
        End If
        Dim WithThroughBoltHoles As Boolean = False
        If (portData.PropertyExists("withThroughBoltHoles")) Then
            WithThroughBoltHoles = portData.Item("withThroughBoltHoles").ValueToBoolean
        End If
        Dim NominalID As String = "0.0"
        If (portData.PropertyExists("NominalID")) Then
            NominalID = portData.Item("NominalID").Value
        End If

        ' The empty Category makes UpdatePortData use the port type as the category of any newly
        ' created cavity.
        Return UpdatePortData(PortIndex, PortSize, Description, PortType, RatedPressure, PressureLineMaxFlow, ReturnLineMaxFlow, Mounting, NominalID, WithOring, WithThroughBoltHoles, unitType, cavityName, "")
    End Function


    ''' <summary>
    ''' Rescales RatedPressure with the Pressure category and the two max-flow columns with the Flow
    ''' category, in place. The factor and precision come from GetDBUnitToCurntUnitConFactor; for
    ''' example, factor 2.5 with precision 1 turns "4" into 10.0. A factor of exactly 1 skips the
    ''' column. Empty or non-numeric cells are left as they are.
    ''' </summary>
    Private Sub ChangeTableValuesToCurntUnit(ByRef oTempTable As System.Data.DataTable, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType)
        Dim RowIndex, ColIndex As Integer
        Dim Precision As Integer
        For ColIndex = 0 To oTempTable.Columns.Count - 1
            Dim ColumnName, PropCategory As String
            ColumnName = oTempTable.Columns(ColIndex).ColumnName

            If ColumnName = "RatedPressure" Or ColumnName = "PressureLineMaxFlow" Or ColumnName = "ReturnLineMaxFlow" Then
                PropCategory = oResManager.GetString("Flow")
                If ColumnName = "RatedPressure" Then
                    PropCategory = oResManager.GetString("Pressure")
                End If
                ' Precision is passed ByRef and set by this call for the current column before its
                ' rows are rounded.
                Dim ConFactor As Double = GetDBUnitToCurntUnitConFactor(mvarHyDrawGenData, Precision, PropCategory, UnitType)

                If ConFactor <> 1.0 Then
                    For RowIndex = 0 To oTempTable.Rows.Count - 1
                        If oTempTable.Rows.Item(RowIndex).Item(ColIndex).ToString <> String.Empty Then
                            Dim OldValue As Double

                            If Double.TryParse(oTempTable.Rows.Item(RowIndex).Item(ColIndex).ToString, OldValue) Then
                                oTempTable.Rows.Item(RowIndex).Item(ColIndex) = Math.Round(OldValue * ConFactor, Precision)
                            End If

                        End If
                    Next
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' defaultUnitId is the category's unit for the UnitType argument, and curntUnitId the unit for
    ''' the current data unit type. The precision comes from curntUnitId, and the factor is
    ''' requested with defaultUnitId as the first argument. GetDBUnitToCurntUnitConFactor swaps both
    ''' of these choices.
    ''' </summary>
    Private Function GetCurntUnitToDBUnitConFactor(ByRef Precision As Integer, ByVal UnitCategory As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Double
        Dim curntUnitType As HyDrawSystem.Utilities.EnumUnitType
        Dim curntUnitId, defaultUnitId As Integer
        Dim CatID As Integer

        curntUnitType = mvarHyDrawGenData.GetCurrentDataUnitType       ' Get data unit type
        CatID = mvarHyDrawGenData.GetUnitCategoryID(UnitCategory)
        defaultUnitId = mvarHyDrawGenData.GetDefaultUnitID(CatID, UnitType)
        curntUnitId = mvarHyDrawGenData.GetDefaultUnitID(CatID, curntUnitType)
        Precision = mvarHyDrawGenData.GetUnitPrecision(curntUnitId)                 ' Get precision
        Return mvarHyDrawGenData.GetUnitConversionFactor(defaultUnitId, curntUnitId)     'Get conversion factor between two units
    End Function
    ''' <summary>
    ''' Mirror of GetCurntUnitToDBUnitConFactor that takes the HyDrawGenData instance as an
    ''' argument. The precision is that of defaultUnitId, and the factor is requested with
    ''' curntUnitId first.
    ''' </summary>
    Private Function GetDBUnitToCurntUnitConFactor(ByVal oHyDrawData As HyDrawGenData, ByRef Precision As Integer, ByVal UnitCategory As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Double
        Dim curntUnitType As HyDrawSystem.Utilities.EnumUnitType
        Dim curntUnitId, defaultUnitId As Integer
        Dim CatID As Integer

        curntUnitType = oHyDrawData.GetCurrentDataUnitType       ' Get data unit type
        CatID = oHyDrawData.GetUnitCategoryID(UnitCategory)
        defaultUnitId = oHyDrawData.GetDefaultUnitID(CatID, UnitType)
        curntUnitId = oHyDrawData.GetDefaultUnitID(CatID, curntUnitType)
        Precision = oHyDrawData.GetUnitPrecision(defaultUnitId)                 ' Get precision
        Return oHyDrawData.GetUnitConversionFactor(curntUnitId, defaultUnitId)     'Get conversion factor between two units
    End Function

    ''' <summary>
    ''' Multiplies by the factor and rounds to the returned precision; text that does not parse
    ''' gives 0.0. The product is taken from the Value text itself, converted implicitly, once
    ''' TryParse has shown it to be numeric.
    ''' </summary>
    Private Function ConvertValueFromDBUnitToCurrentUnit(ByVal oHyDrawData As HyDrawGenData, ByVal UnitCategory As String, ByVal Value As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Double
        Dim Precision As Integer
        Dim ConFactor As Double
        ConFactor = GetDBUnitToCurntUnitConFactor(oHyDrawData, Precision, UnitCategory, UnitType)
        Dim OldValue As Double
        If Double.TryParse(Value, OldValue) Then
            Return Math.Round((Value * ConFactor), Precision)
        Else
            Return 0.0
        End If

    End Function

    ''' <summary>
    ''' Rounds to the precision of the current data unit; text that does not parse gives 0.0.
    ''' </summary>
    Private Function ConvertValueFromCurntUnitToDataBaseUnit(ByVal UnitCategory As String, ByVal Value As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Double
        Dim Precision As Integer
        Dim ConFactor As Double
        ConFactor = GetCurntUnitToDBUnitConFactor(Precision, UnitCategory, UnitType)

        Dim OldValue As Double
        If Double.TryParse(Value, OldValue) Then
            Return Math.Round((OldValue * ConFactor), Precision)
        Else
            Return 0.0
        End If

    End Function
    ''' <summary>
    ''' Upgrades an older library: adds the Mounting, NominalID, WithOring and WithThroughBoltHoles
    ''' property rows that are missing, then adds the matching PortSize columns, all in one
    ''' transaction. New rows are mandatory, not displayed, and appended after the existing sort
    ''' keys.
    ''' </summary>
    Public Function AddNewMandatoryProperties() As Boolean
        Dim DisplayName As String
        DisplayName = oResManager.GetString("Mounting")
        Dim InternalName As String = "Mounting"

        Dim DataType As Integer = EnumPropertyDataType.Text
        Dim UnitId As Integer = 0
        Dim strSQLCmdText As String
        Dim isDisplay As Boolean = False
        ' These reads run before BeginTransaction, because a command without the transaction fails
        ' on oConn once the transaction is pending.
        Dim existForMounting = isPortPropertyExistsByInternalName(InternalName)
        Dim existForNominalID = isPortPropertyExistsByInternalName("NominalID")
        Dim existForWithOring = isPortPropertyExistsByInternalName("WithOring")
        Dim existForWithThroughBoltHoles = isPortPropertyExistsByInternalName("withThroughBoltHoles")
        ' The existing row count becomes the SortKey of the first new row and grows after each
        ' insert. With 12 rows and all four properties missing, the new rows get 12, 13, 14 and
        ' 15.
        Dim iCount As Integer = GetNumberOfProperties()


        Dim oledbtrans As System.Data.OleDb.OleDbTransaction = Nothing


        Try
            oledbtrans = oConn.BeginTransaction
        Catch ex As Exception
            Return False
        End Try

        If Not existForMounting Then
            strSQLCmdText = "Insert Into PortProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty,MandatoryItem, SortKey) Values(" & AddQuotes(InternalName) & "," & AddQuotes(DisplayName) & "," & DataType & "," & UnitId & "," & GetBooleanValue(isDisplay) & "," & GetBooleanValue(True) & "," & iCount & ")"
            If Not CommandExicuteNonQuery(strSQLCmdText, oledbtrans) Then
                oledbtrans.Rollback()
                oledbtrans.Dispose()
                Return False
            End If
            iCount = iCount + 1
        End If

        ' NominalID is the only property here created with data type Number and a nonzero unit
        ' category. Data type Number is also the one that display-property seeding marks with ShowUnit.
        If Not existForNominalID Then
            DisplayName = oResManager.GetString("NominalID")
            InternalName = "NominalID"
            DataType = EnumPropertyDataType.Number
            UnitId = 29
            strSQLCmdText = "Insert Into PortProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty,MandatoryItem, SortKey) Values(" & AddQuotes(InternalName) & "," & AddQuotes(DisplayName) & "," & DataType & "," & UnitId & "," & GetBooleanValue(isDisplay) & "," & GetBooleanValue(True) & "," & iCount & ")"
            If Not CommandExicuteNonQuery(strSQLCmdText, oledbtrans) Then
                oledbtrans.Rollback()
                oledbtrans.Dispose()
                Return False
            End If
            iCount = iCount + 1
        End If

        If Not existForWithOring Then
            DisplayName = oResManager.GetString("WithORing")
            InternalName = "WithOring"
            DataType = EnumPropertyDataType.YesNo
            UnitId = 0
            strSQLCmdText = "Insert Into PortProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty,MandatoryItem, SortKey) Values(" & AddQuotes(InternalName) & "," & AddQuotes(DisplayName) & "," & DataType & "," & UnitId & "," & GetBooleanValue(isDisplay) & "," & GetBooleanValue(True) & "," & iCount & ")"
            If Not CommandExicuteNonQuery(strSQLCmdText, oledbtrans) Then
                oledbtrans.Rollback()
                oledbtrans.Dispose()
                Return False
            End If
            iCount = iCount + 1
        End If

        If Not existForWithThroughBoltHoles Then
            DisplayName = oResManager.GetString("WithThroughBoltHoles")
            InternalName = "WithThroughBoltHoles"
            DataType = EnumPropertyDataType.YesNo
            UnitId = 0
            strSQLCmdText = "Insert Into PortProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty,MandatoryItem, SortKey) Values(" & AddQuotes(InternalName) & "," & AddQuotes(DisplayName) & "," & DataType & "," & UnitId & "," & GetBooleanValue(isDisplay) & "," & GetBooleanValue(True) & "," & iCount & ")"
            If Not CommandExicuteNonQuery(strSQLCmdText, oledbtrans) Then
                oledbtrans.Rollback()
                oledbtrans.Dispose()
                Return False
            End If
            iCount = iCount + 1
        End If

        ' The four PortSize columns are added without checking whether they already exist. If any
        ' ALTER fails, for instance because the column is already present, the whole transaction
        ' rolls back, including the property rows inserted above, and False is returned.
        strSQLCmdText = "ALTER table " & "PortSize" & " ADD " & "Mounting" & " " & GetDataType("TEXT(50)") & ""
        If Not CommandExicuteNonQuery(strSQLCmdText, oledbtrans) Then
            oledbtrans.Rollback()
            oledbtrans.Dispose()
            Return False
        End If

        strSQLCmdText = "ALTER table " & "PortSize" & " ADD " & "NominalID" & " " & GetDataType("Double") & ""
        If Not CommandExicuteNonQuery(strSQLCmdText, oledbtrans) Then
            oledbtrans.Rollback()
            oledbtrans.Dispose()
            Return False
        End If

        strSQLCmdText = "ALTER table " & "PortSize" & " ADD " & "WithOring" & " " & GetDataType("LOGICAL") & ""
        If Not CommandExicuteNonQuery(strSQLCmdText, oledbtrans) Then
            oledbtrans.Rollback()
            oledbtrans.Dispose()
            Return False
        End If

        strSQLCmdText = "ALTER table " & "PortSize" & " ADD " & "WithThroughBoltHoles" & " " & GetDataType("LOGICAL") & ""
        If Not CommandExicuteNonQuery(strSQLCmdText, oledbtrans) Then
            oledbtrans.Rollback()
            oledbtrans.Dispose()
            Return False
        End If


        ' The property rows and the new columns are committed together, so either both are kept or
        ' neither is.
        oledbtrans.Commit()
        oledbtrans.Dispose()
        Return True
    End Function

#Region "Property Display"
    ''' <summary>
    ''' Creates PortDisplayProperties, with an auto-numbered PropertyID and a unique InternalName,
    ''' and PortDisplayPropertyInfo in one transaction, then seeds them from the displayable port
    ''' and design properties. If either table already exists, CREATE TABLE fails, everything rolls
    ''' back and False is returned. The seeding results are not checked, so True only means both
    ''' tables were created.
    ''' </summary>
    Public Function UpdateDatabaseForDisplayProperties() As Boolean

        Dim sqlCmdText As String
        sqlCmdText = "CREATE TABLE PortDisplayProperties (PropertyID " & GetDataType("COUNTER") & " CONSTRAINT PrimaryKey PRIMARY KEY, InternalName " & GetDataType("TEXT(100)") & " UNIQUE, DisplayName " & GetDataType("TEXT(100)") & ")"

        Dim oledbtrans As System.Data.OleDb.OleDbTransaction = Nothing
        Try
            oledbtrans = oConn.BeginTransaction
        Catch ex As Exception
            Return False
        End Try
        If CommandExicuteNonQuery(sqlCmdText, oledbtrans) Then

            sqlCmdText = "CREATE TABLE PortDisplayPropertyInfo (DisplayPropID " & GetDataType("long") & ", PropertyID " & GetDataType("long") & ", isDesignProperty " & GetDataType("LOGICAL") & ", Prefix " & GetDataType("TEXT(20)") & ", Suffix " & GetDataType("TEXT(20)") & ", ShowUnit " & GetDataType("LOGICAL") & ", PropIndex " & GetDataType("Integer") & " )"
            If CommandExicuteNonQuery(sqlCmdText, oledbtrans) Then
                ' The commit comes before the seeding calls, because each seeding insert begins
                ' its own transaction on oConn, which cannot happen while this one is pending.
                oledbtrans.Commit()
                oledbtrans.Dispose()

                AddDisplayPropertiesForModelProperty()
                AddDisplayPropertiesForDesignProperty()
                Return True
            Else
                oledbtrans.Rollback()
                oledbtrans.Dispose()
                Return False
            End If
        Else
            oledbtrans.Rollback()
            oledbtrans.Dispose()
            Return False
        End If

    End Function
    ''' <summary>
    ''' Same loop as AddDisplayPropertiesForModelProperty, but each info row is marked as a design
    ''' property.
    ''' </summary>
    Private Function AddDisplayPropertiesForDesignProperty() As Boolean
        Dim dtModel As DataTable

        dtModel = GetDisplayableDesignProperties()
        For Each modelrow As DataRow In dtModel.Rows
            Dim PropertyID As Integer
            Dim PropName As String

            Dim DisplayName As String
            Dim DisplayPropID As Integer
            Dim ShowUnit As Boolean = False
            Dim DataType As Integer

            PropertyID = modelrow("PropertyID")
            PropName = modelrow("InternalName")
            DisplayName = modelrow("DisplayName")


            DataType = modelrow("PropertyDataType")
            If DataType = EnumPropertyDataType.Number Then
                ShowUnit = True
            End If
            If AddDisplayProperty(DisplayName, PropName) = True Then
                ' The new row's auto-numbered ID is read back by display name. This relies on the
                ' name being unique in PortDisplayProperties; if it repeats, the scalar read
                ' returns the first matching row.
                DisplayPropID = GetDisplayPropertyID(DisplayName)
                If AddDisplayPropertyInfo(DisplayPropID, PropertyID, True, String.Empty, String.Empty, ShowUnit, 1) = True Then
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
    ''' Adds one PortDisplayProperties row per displayable property, plus one info row at PropIndex
    ''' 1 with no prefix or suffix. ShowUnit is set only for data type Number. Each insert commits on its
    ''' own, so stopping at a failure keeps the rows already written.
    ''' </summary>
    Private Function AddDisplayPropertiesForModelProperty() As Boolean
        Dim dtModel As DataTable

        dtModel = GetDisplayableModelProperties()
        For Each modelrow As DataRow In dtModel.Rows
            Dim PropertyID As Integer
            Dim PropName As String

            Dim DisplayName As String
            Dim DisplayPropID As Integer
            Dim ShowUnit As Boolean = False
            Dim DataType As Integer

            PropertyID = modelrow("PropertyID")
            PropName = modelrow("InternalName")
            DisplayName = modelrow("DisplayName")


            DataType = modelrow("PropertyDataType")
            If DataType = EnumPropertyDataType.Number Then
                ShowUnit = True
            End If
            If AddDisplayProperty(DisplayName, PropName) = True Then
                DisplayPropID = GetDisplayPropertyID(DisplayName)
                If AddDisplayPropertyInfo(DisplayPropID, PropertyID, False, String.Empty, String.Empty, ShowUnit, 1) = True Then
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
    ''' Rows whose DisplayProperty is true, ordered by display name. The seeding loops insert in
    ''' this order, so the auto-numbered IDs follow it.
    ''' </summary>
    Public Function GetDisplayableModelProperties() As DataTable
        Dim strSQLStmt As String
        Dim bIsDisplay As Boolean = True

        strSQLStmt = "Select * From PortProperty where DisplayProperty = " & GetBooleanValue(bIsDisplay) & " order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(strSQLStmt, "DisplayableProperties")

    End Function
    Public Function GetDisplayableDesignProperties() As DataTable
        Dim strSQLStmt As String
        Dim bIsDisplay As Boolean = True

        strSQLStmt = "Select * From PortDesignProperty where DisplayProperty = " & GetBooleanValue(bIsDisplay) & " order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(strSQLStmt, "DisplayableDesignProperties")
    End Function
    ''' <summary>
    ''' When the query fails, the helper returns Nothing, dt.Rows throws, the error is logged, and
    ''' the function returns Nothing.
    ''' </summary>
    Public Function GetDisplayProperties() As DataTable
        Try
            Dim strSQLStmt As String


            strSQLStmt = "Select * FROM PortDisplayProperties order by DisplayName"

            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(strSQLStmt, "DisplayProperties")
            ComponentData.Log("GetDisplayProperties " & dt.Rows.Count)
            Return dt
        Catch ex As Exception
            ComponentData.Log("GetDisplayProperties Error " & ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns 0 when no display property has this name; DeleteDisplayProperty reads 0 as nothing
    ''' to delete.
    ''' </summary>
    Public Function GetDisplayPropertyID(ByVal displayName As String) As Integer
        Dim sqlCmdText As String
        sqlCmdText = "Select PropertyID From PortDisplayProperties Where DisplayName = '" & EscapeSqlText(displayName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
    End Function
    Public Function GetDisplayPropertyIDByInternalName(ByVal InternalName As String) As Integer
        Dim sqlCmdText As String
        sqlCmdText = "Select PropertyID From PortDisplayProperties Where InternalName = '" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
    End Function

    ''' <summary>
    ''' With a transaction, the insert joins it and is not committed here; the overload without one
    ''' commits on its own. Both overloads are declared without a return type and return the Boolean
    ''' as Object.
    ''' </summary>
    Public Function AddDisplayPropertyInfo(ByVal displayPropID As Integer, ByVal PropertyID As Integer, ByVal isDesignProp As Boolean, ByVal Prefix As String, ByVal Suffix As String, ByVal ShowUnit As Boolean, ByVal PropIndex As Integer, ByVal oTrans As System.Data.OleDb.OleDbTransaction)
        Dim sqlCmdText As String
        sqlCmdText = "Insert Into PortDisplayPropertyInfo(DisplayPropID,PropertyID,isDesignProperty,Prefix,Suffix,ShowUnit,PropIndex) Values(" & displayPropID & "," & PropertyID & "," & GetBooleanValue(isDesignProp) & "," & AddQuotes(Prefix) & "," & AddQuotes(Suffix) & "," & GetBooleanValue(ShowUnit) & "," & PropIndex & ")"
        Return TransactedCommandExicuteNonQuery(sqlCmdText, oTrans)
    End Function
    Public Function AddDisplayPropertyInfo(ByVal displayPropID As Integer, ByVal PropertyID As Integer, ByVal isDesignProp As Boolean, ByVal Prefix As String, ByVal Suffix As String, ByVal ShowUnit As Boolean, ByVal PropIndex As Integer)
        Dim sqlCmdText As String
        sqlCmdText = "Insert Into PortDisplayPropertyInfo(DisplayPropID,PropertyID,isDesignProperty,Prefix,Suffix,ShowUnit,PropIndex) Values(" & displayPropID & "," & PropertyID & "," & GetBooleanValue(isDesignProp) & "," & AddQuotes(Prefix) & "," & AddQuotes(Suffix) & "," & GetBooleanValue(ShowUnit) & "," & PropIndex & ")"
        Return TransactedCommandExicuteNonQuery(sqlCmdText)
    End Function
    ''' <summary>
    ''' PropertyID is auto-numbered by the table, so callers read it back with GetDisplayPropertyID
    ''' after the insert.
    ''' </summary>
    Function AddDisplayProperty(ByVal Name As String, ByVal IntName As String, ByVal oTrans As System.Data.OleDb.OleDbTransaction)
        Dim sSqlStmt As String
        sSqlStmt = "Insert Into PortDisplayProperties(InternalName,DisplayName) Values(" & AddQuotes(IntName) & "," & AddQuotes(Name) & ")"
        Return TransactedCommandExicuteNonQuery(sSqlStmt, oTrans)
    End Function
    Function AddDisplayProperty(ByVal Name As String, ByVal IntName As String)
        Dim sSqlStmt As String
        sSqlStmt = "Insert Into PortDisplayProperties(InternalName,DisplayName) Values(" & AddQuotes(IntName) & "," & AddQuotes(Name) & ")"
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function
    Function UpdateDisplayProperty(ByVal Name As String, ByVal PropertyID As Integer)
        Dim sSqlStmt As String
        sSqlStmt = "Update PortDisplayProperties Set DisplayName =" & AddQuotes(Name) & " where PropertyID =" & PropertyID & ""
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function
    ''' <summary>
    ''' Targets a single info row by DisplayPropID and PropIndex, since one display property can
    ''' have several info rows, one per index. A Nothing prefix or suffix is written as an empty
    ''' string, because concatenating Nothing adds no text.
    ''' </summary>
    Function UpdateDisplayPropertyInfo(ByVal displayPropID As Integer, ByVal PropertyID As Integer, ByVal isDesignProp As Boolean, ByVal Prefix As String, ByVal Suffix As String, ByVal ShowUnit As Boolean, ByVal PropIndex As Integer)
        Dim sSqlStmt As String
        sSqlStmt = "Update PortDisplayPropertyInfo Set PropertyID = " & PropertyID & ",isDesignProperty =" & GetBooleanValue(isDesignProp) & ",Prefix ='" & EscapeSqlText(Prefix) & "',Suffix ='" & EscapeSqlText(Suffix) & "',ShowUnit =" & GetBooleanValue(ShowUnit) & " where DisplayPropID = " & displayPropID & " and PropIndex =" & PropIndex
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function
    ''' <summary>
    ''' Removes the info rows before the header row. The info delete result is ignored; the
    ''' header delete result is returned.
    ''' </summary>
    Public Function DeleteDisplayProperty(ByVal PropName As String) As Boolean
        ' PropID 0 means no display property has this name. Nothing is deleted and the function
        ' returns its default, False.
        Dim PropID As Integer = GetDisplayPropertyID(PropName)
        If PropID > 0 Then
            DeleteDisplayPropertyInfo(PropID)
            Dim sSqlStmt As String

            sSqlStmt = "Delete From PortDisplayProperties where PropertyID = " & PropID
            Return TransactedCommandExicuteNonQuery(sSqlStmt)
        End If

    End Function
    ''' <summary>
    ''' Removes a single info row; the overload with only DisplayPropID removes every index of that
    ''' display property.
    ''' </summary>
    Public Function DeleteDisplayPropertyInfo(ByVal DisplayPropID As Integer, ByVal PropertyIndex As Integer) As Boolean

        Dim sSqlStmt As String

        sSqlStmt = "Delete From PortDisplayPropertyInfo where DisplayPropID = " & DisplayPropID & " and PropIndex =" & PropertyIndex
        Return TransactedCommandExicuteNonQuery(sSqlStmt)

    End Function
    Public Function DeleteDisplayPropertyInfo(ByVal DisplayPropID As Integer) As Boolean
        Dim sSqlStmt As String

        sSqlStmt = "Delete From PortDisplayPropertyInfo where DisplayPropID = " & DisplayPropID
        Return TransactedCommandExicuteNonQuery(sSqlStmt)
    End Function
    ''' <summary>
    ''' Reads the first column of the first matching row, which is DisplayPropID in the table as
    ''' UpdateDatabaseForDisplayProperties creates it. A match therefore returns the same ID: ID 5
    ''' with index 2 present gives 5 and True, and an absent pair gives 0 and False. An ID of 0
    ''' always reads as absent.
    ''' </summary>
    Public Function DisplayPropertyInfoExist(ByVal DisplayPropID As Integer, ByVal PropertyIndex As Integer) As Boolean
        Dim sqlCmdText As String

        sqlCmdText = "Select * From PortDisplayPropertyInfo where DisplayPropID = " & DisplayPropID & " and PropIndex =" & PropertyIndex
        Dim iCount As Integer
        iCount = GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)
        If iCount = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Ordered by PropIndex, so the info rows come back in the sequence of their indexes.
    ''' </summary>
    Public Function GetDisplayPropertyInfo(ByVal displayPropID As Integer) As DataTable
        Dim strSQLStmt As String
        strSQLStmt = "Select * From PortDisplayPropertyInfo where DisplayPropID = " & displayPropID & " order by PropIndex"
        Return FillUsingAdapterAndReturnDataTable(strSQLStmt, "DisplayPropertyInfo")
    End Function

    ''' <summary>
    ''' Reads only the schema of PortType.PortType and widens the column to TEXT(50) when its
    ''' reported size is below 50. The reader is closed before the ALTER, because oConn cannot run
    ''' another command while a reader is open. Every failure is ignored.
    ''' </summary>
    Private Sub UpdatePortTypeFieldSize()
        ' when type of the column is changed the size is updated.
        Dim sSQLStatement As String

        Try
            Dim ocmd As New OleDbCommand("SELECT PORTTYPE FROM PORTTYPE", oConn)
            Dim odr As OleDbDataReader = ocmd.ExecuteReader(CommandBehavior.SchemaOnly)

            Dim tblSchema As DataTable = odr.GetSchemaTable()
            Dim ieffSize As Integer = Convert.ToInt32(tblSchema.Rows(0)("ColumnSize"))

            odr.Close()
            If ieffSize < 50 Then
                sSQLStatement = "ALTER table " & "PortType" & "  ALTER Column " & "PortType" & " " & GetDataType("TEXT(50)") & ""
                TransactedCommandExicuteNonQuery(sSQLStatement)
            End If

        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Used by IsPropertyCurencyType. Returns 0 when the internal name is unknown.
    ''' </summary>
    Public Function GetPropertyDataTypeID(ByVal InternalName As String) As Integer

        Dim sqlCmdText As String
        sqlCmdText = "Select PropertyDataType From PortProperty where InternalName ='" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Public Function GetDesignPropertyDataTypeID(ByVal InternalName As String) As Integer

        Dim sqlCmdText As String
        sqlCmdText = "Select PropertyDataType From PortDesignProperty where InternalName ='" & EscapeSqlText(InternalName) & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sqlCmdText)

    End Function
    Public Function GetPortDesignProperties() As DataTable

        Dim sSqlStmt As String
        sSqlStmt = "Select * From PortDesignProperty"
        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortDesignProperties")

    End Function
    ''' <summary>
    ''' Uses SQL Server catalog views, so on the Access file each statement fails and the False
    ''' result is ignored. On SQL Server each statement drops the named check constraint on Prefix
    ''' or Suffix only when it exists. Each statement runs in its own transaction, and a repeated
    ''' call changes nothing.
    ''' </summary>
    Public Sub RemoveZeroLengthConstraints()

        Dim strSqlStmt As String
        strSqlStmt = "If EXISTS(SELECT * FROM sys.objects so JOIN sys.schemas sc ON so.schema_id = sc.schema_id WHERE so.name = N'SSMA_CC$PortDisplayPropertyInfo$Prefix$disallow_zero_length' AND sc.name = N'dbo' AND type in (N'C'))"
        strSqlStmt = strSqlStmt & "ALTER TABLE PortDisplayPropertyInfo DROP CONSTRAINT [SSMA_CC$PortDisplayPropertyInfo$Prefix$disallow_zero_length]"
        TransactedCommandExicuteNonQuery(strSqlStmt)

        strSqlStmt = "If EXISTS(SELECT * FROM sys.objects so JOIN sys.schemas sc ON so.schema_id = sc.schema_id WHERE so.name = N'SSMA_CC$PortDisplayPropertyInfo$Suffix$disallow_zero_length' AND sc.name = N'dbo' AND type in (N'C'))"
        strSqlStmt = strSqlStmt & "ALTER TABLE PortDisplayPropertyInfo DROP CONSTRAINT [SSMA_CC$PortDisplayPropertyInfo$Suffix$disallow_zero_length]"
        TransactedCommandExicuteNonQuery(strSqlStmt)

    End Sub
    ''' <summary>
    ''' Builds the IN list from the first column of each row: rows holding 3, 7 and 9 give "3,7,9".
    ''' With no rows the list is NULL, "IN (NULL)" matches nothing, and an empty table is returned.
    ''' </summary>
    Public Function GetDisplayPropertyInfoWithPropDetails(ByVal DisplayPropIDs As System.Data.DataTable) As DataTable
        Dim isDP As Boolean = False
        Dim DisplayPropIDList As String = String.Empty
        Dim strSqlStmt As String
        ' The IDs are read from column 0, whatever that column is named, and placed unquoted in
        ' the list.
        If DisplayPropIDs.Rows.Count = 1 Then
            DisplayPropIDList = DisplayPropIDList & DisplayPropIDs.Rows.Item(0).Item(0).ToString()
        ElseIf DisplayPropIDs.Rows.Count > 1 Then
            DisplayPropIDList = DisplayPropIDList & DisplayPropIDs.Rows.Item(0).Item(0).ToString()
            For index As Integer = 1 To DisplayPropIDs.Rows.Count - 1
                DisplayPropIDList = DisplayPropIDList & "," & DisplayPropIDs.Rows.Item(index).Item(0).ToString()
            Next
        End If
        If DisplayPropIDList = String.Empty Then DisplayPropIDList = "NULL"
        strSqlStmt = "Select * from PortDisplayPropertyInfo where DisplayPropID In (" & DisplayPropIDList & ") and isDesignProperty <> 0"

        Dim DesignPropIDSAvail As System.Data.DataTable
        DesignPropIDSAvail = FillUsingAdapterAndReturnDataTable(strSqlStmt, "isDesignProperty")

        If Not DesignPropIDSAvail Is Nothing Then
            If DesignPropIDSAvail.Rows.Count > 0 Then
                isDP = True
            End If
        End If

        strSqlStmt = "Select   distinct PortDisplayPropertyInfo.DisplayPropID ,PortDisplayProperties.InternalName as DisplayPropInternalName,PortDisplayPropertyInfo.isDesignProperty,PortDisplayPropertyInfo.Prefix,"
        strSqlStmt = strSqlStmt & " PortDisplayPropertyInfo.Suffix, PortDisplayPropertyInfo.ShowUnit, PortDisplayPropertyInfo.PropIndex, PortProperty.PropertyID, PortProperty.InternalName,"
        strSqlStmt = strSqlStmt & " PortProperty.DisplayName, PortProperty.PropertyDataType, PortProperty.UnitCategory, "

        strSqlStmt = strSqlStmt & " PortDesignProperty.InternalName as DesignInternalName, PortDesignProperty.DisplayName As DesignDispName, "
        strSqlStmt = strSqlStmt & " PortDesignProperty.UnitCategory as DesignUnitCat"

        ' When any selected info row is a design property, PortProperty is left-joined, so rows
        ' whose PropertyID is not a port property are kept with NULL port columns. Otherwise the
        ' inner join keeps only rows with a matching port property. PortDesignProperty is
        ' left-joined in both cases.
        If isDP Then
            ' The nested parentheses group the joins, as Access SQL requires when a query has more
            ' than one join.
            strSqlStmt = strSqlStmt & " From PortDisplayProperties INNER JOIN ((PortDisplayPropertyInfo left join  PortProperty On PortDisplayPropertyInfo.PropertyID = PortProperty.PropertyID)"
        Else
            strSqlStmt = strSqlStmt & " From PortDisplayProperties INNER JOIN ((PortDisplayPropertyInfo inner join  PortProperty On PortDisplayPropertyInfo.PropertyID = PortProperty.PropertyID)"
        End If
        strSqlStmt = strSqlStmt & " Left join PortDesignProperty on PortDisplayPropertyInfo.PropertyID = PortDesignProperty.PropertyID)"
        strSqlStmt = strSqlStmt & " ON PortDisplayProperties.PropertyID = PortDisplayPropertyInfo.DisplayPropID where DisplayPropID IN( " & DisplayPropIDList

        strSqlStmt = strSqlStmt & ")"

        Return FillUsingAdapterAndReturnDataTable(strSqlStmt, "DisplayPropertyInfo")

    End Function
    ''' <summary>
    ''' On SQL Server names are compared with N'...' literals so Unicode names match; the Access
    ''' file gets plain literals. The first name is always added, and later Nothing or blank names
    ''' are skipped: {"A", "", "B"} gives IN ('A','B'). An empty array, or a single blank name,
    ''' gives "where 1=0", and the method returns an empty table.
    ''' </summary>
    Public Function GetPropertyUnitCategoryIDFromInternalName(ByVal InternalName() As String) As DataTable
        Dim sSqlStmt As String
        sSqlStmt = "Select InternalName,UnitCategory,DisplayName From PortProperty where"

        If InternalName.Length = 1 Then
            If InternalName(0).Trim() <> String.Empty Then
                If UseSQLLibrary Then
                    sSqlStmt = sSqlStmt & " InternalName = N'" & EscapeSqlText(InternalName(0)) & "'"
                Else
                    sSqlStmt = sSqlStmt & " InternalName='" & EscapeSqlText(InternalName(0)) & "'"
                End If
            End If
        ElseIf InternalName.Length > 1 Then
            If UseSQLLibrary Then
                sSqlStmt = sSqlStmt & " InternalName IN (N'" & EscapeSqlText(InternalName(0)) & "'"
            Else
                sSqlStmt = sSqlStmt & " InternalName IN ('" & EscapeSqlText(InternalName(0)) & "'"
            End If

            For index As Integer = 1 To InternalName.Length - 1
                If Not InternalName(index) Is Nothing Then
                    If InternalName(index).Trim() <> String.Empty Then
                        If UseSQLLibrary Then
                            sSqlStmt = sSqlStmt & ",N'" & EscapeSqlText(InternalName(index)) & "'"
                        Else
                            sSqlStmt = sSqlStmt & ",'" & EscapeSqlText(InternalName(index)) & "'"
                        End If
                    End If
                End If
            Next
            sSqlStmt = sSqlStmt & ")"
        End If
        If sSqlStmt.EndsWith("where") Then sSqlStmt &= " 1=0"

        Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortProperty")

    End Function
    ''' <summary>
    ''' unitType arrives as text and is compared with EnumUnitType.Imperial; any other value selects
    ''' the metric unit. On SQL Server the unit is joined in from the Unit and UnitCategory tables,
    ''' which also adds a UnitCategoryID column. On Access it comes from HyDrawGenData through
    ''' AddUnitToDataTable as a Unit column. Properties without a unit get NULL in both cases.
    ''' </summary>
    Public Function GetPropertyDisplayNameandUnit(ByVal unitType As String) As DataTable
        If UseSQLLibrary Then
            Dim sSqlStmt As String

            sSqlStmt = " select * from "
            sSqlStmt = sSqlStmt + " (Select DisplayName,UnitCategory,InternalName from PortProperty ) table1 "
            sSqlStmt = sSqlStmt + " Left Join "
            sSqlStmt = sSqlStmt + " (SELECT unit,UnitCategory.UnitCategoryID FROM Unit, UnitCategory "
            If unitType = HyDrawSystem.Utilities.EnumUnitType.Imperial Then
                sSqlStmt = sSqlStmt + " Where Unit.UnitId = UnitCategory.UnitIDImperial) table2 "
            Else
                sSqlStmt = sSqlStmt + " Where Unit.UnitId = UnitCategory.UnitIDMetric) table2 "
            End If
            sSqlStmt = sSqlStmt + " on table1.UnitCategory = table2.UnitCategoryID "

            Return FillUsingAdapterAndReturnDataTable(sSqlStmt, "PortProperty")
        Else
            Dim strSQLStmt As String
            strSQLStmt = "Select DisplayName,UnitCategory, InternalName from PortProperty "
            Dim dt As DataTable
            dt = FillUsingAdapterAndReturnDataTable(strSQLStmt, "ModelProperty")
            AddUnitToDataTable(dt, unitType)
            Return dt

        End If
    End Function
    ''' <summary>
    ''' Returns one row per info row, together with its header's names. The left join to
    ''' PortProperty keeps info rows of design properties, with NULL in the property name and unit
    ''' category columns.
    ''' </summary>
    Public Function GetPortDisplayPropertyWithUnitCategory() As DataTable
        Dim strSqlStmt As String

        strSqlStmt = " Select table1.DisplayPropID ,table1.PropertyID,table1.DisplayName ,table1.InternalName ,isDesignProperty, Prefix , Suffix, ShowUnit ,PropIndex ,table2.PropertyDisplayName ,table2.PropertyInternalName ,UnitCategory  from "
        strSqlStmt = strSqlStmt & " (select PortDisplayPropertyInfo.DisplayPropID , PortDisplayPropertyInfo.PropertyID,InternalName,DisplayName,isDesignProperty ,Prefix ,Suffix ,ShowUnit ,PropIndex   from PortDisplayProperties , PortDisplayPropertyInfo "
        strSqlStmt = strSqlStmt & " where PortDisplayProperties.PropertyID = PortDisplayPropertyInfo.DisplayPropID) table1 "
        strSqlStmt = strSqlStmt & " LEFT JOIN "
        strSqlStmt = strSqlStmt & " (Select PropertyID ,InternalName as PropertyInternalName ,DisplayName as PropertyDisplayName,UnitCategory  from PortProperty ) table2 "
        strSqlStmt = strSqlStmt & " on table1.PropertyID = table2.PropertyID  "
        strSqlStmt = strSqlStmt & " order by table1.DisplayPropID  "
        Return FillUsingAdapterAndReturnDataTable(strSqlStmt, "PortDisplayPropertyWithUnitCategory")
    End Function
    ''' <summary>
    ''' Returns the unit category of up to three properties by internal name. The names are trimmed,
    ''' a repeated name gives one row, and a Nothing argument throws at Trim.
    ''' </summary>
    Public Function GetUnitCategorywithInternalNameForDisplayFormat(ByVal prop1 As String, ByVal prop2 As String, ByVal prop3 As String) As DataTable

        Dim strSqlStmt As String
        strSqlStmt = "select unitcategory ,internalname from PortProperty where internalname in  ('" & EscapeSqlText(prop1.Trim) & "','" & EscapeSqlText(prop2.Trim) & "','" & EscapeSqlText(prop3.Trim) & "') "
        Return FillUsingAdapterAndReturnDataTable(strSqlStmt, "PortProperty")
    End Function
    ''' <summary>
    ''' Only info rows whose PropertyID matches a port property appear, because the first part
    ''' inner-joins PortProperty. The unit comes from a join on SQL Server and from
    ''' AddUnitToDataTable on Access, with the same text comparison of unittype as in
    ''' GetPropertyDisplayNameandUnit.
    ''' </summary>
    Public Function GetDisplayProperty(ByVal unittype As String) As DataTable
        If UseSQLLibrary Then
            Dim strSqlStmt As String

            strSqlStmt = "select  table1.*, table2.unit from"
            strSqlStmt = strSqlStmt & " (SELECT DisplayPropID , PortDisplayPropertyInfo.PropertyID, isDesignProperty, Prefix , Suffix,  PortProperty.UnitCategory  , ShowUnit , PropIndex ,DisplayName "
            strSqlStmt = strSqlStmt & " FROM PortDisplayPropertyInfo ,  PortProperty "
            strSqlStmt = strSqlStmt & " where PortDisplayPropertyInfo.PropertyID =  PortProperty.PropertyID ) As table1 "
            strSqlStmt = strSqlStmt & " Left  Join "
            strSqlStmt = strSqlStmt & " (Select Unit.unit , UnitCategory.UnitCategoryID , PortProperty.PropertyID "
            strSqlStmt = strSqlStmt & " From  PortProperty,Unit, UnitCategory "
            If unittype = HyDrawSystem.Utilities.EnumUnitType.Imperial Then
                strSqlStmt = strSqlStmt & " Where Unit.UnitId = Unitcategory.UnitIDImperial and "
            Else
                strSqlStmt = strSqlStmt & " Where Unit.UnitId = Unitcategory.UnitIDMetric and "
            End If
            strSqlStmt = strSqlStmt & " UnitCategory.UnitCategoryID =  PortProperty.UnitCategory) As table2 "
            strSqlStmt = strSqlStmt & " on table1.PropertyID  = table2.PropertyID "
            strSqlStmt = strSqlStmt & " order by table1.DisplayPropID "

            Return FillUsingAdapterAndReturnDataTable(strSqlStmt, "DisplayPropertyInfo")
        Else
            Dim strSqlStmt As String
            strSqlStmt = " SELECT DisplayPropID , PortDisplayPropertyInfo.PropertyID, isDesignProperty, Prefix , Suffix, PortProperty.UnitCategory  , ShowUnit , PropIndex ,DisplayName "
            strSqlStmt = strSqlStmt & " FROM PortDisplayPropertyInfo , PortProperty "
            strSqlStmt = strSqlStmt & " where PortDisplayPropertyInfo.PropertyID = PortProperty.PropertyID order by DisplayPropID "
            Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(strSqlStmt, "DisplayPropertyInfo")
            AddUnitToDataTable(dt, unittype)
            Return dt
        End If
    End Function
    ''' <summary>
    ''' Builds a category-to-unit map and adds a Unit column of the same type as in dtCat. dic.Add
    ''' throws if dtCat lists a UnitCategoryID twice. Rows with a NULL UnitCategory, or whose
    ''' category has no default unit, keep DBNull in Unit.
    ''' </summary>
    Private Sub AddUnitToDataTable(ByRef dtProperties As DataTable, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType)
        Dim dtCat As DataTable
        dtCat = mvarHyDrawGenData.GetCategoriesWithDefaultUnits(UnitType)

        Dim dic As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

        For Each row As DataRow In dtCat.Rows
            dic.Add(Convert.ToInt32(row("UnitCategoryID")), row("Unit").ToString)
        Next

        Dim col As DataColumn = dtCat.Columns("Unit")
        dtProperties.Columns.Add(col.ColumnName, col.DataType)

        For Each row As DataRow In dtProperties.Rows
            If row.IsNull("UnitCategory") Then Continue For
            ' Field(Of Integer) requires the column to hold Int32 values; any other numeric type
            ' throws InvalidCastException.
            Dim unitCategoryID As Integer = row.Field(Of Integer)("UnitCategory")
            If dic.ContainsKey(unitCategoryID) Then
                row("Unit") = dic(unitCategoryID)
            End If
        Next
    End Sub

End Class
