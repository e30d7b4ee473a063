' Opens an OLE DB connection to component data and answers queries about component models,
' cavities, linked symbols, part numbers, datasheets and optional properties. The data is either
' an Access ComponentData.mdb file in a data folder or a SQL Server catalog, depending on settings
' read in the constructor from a utility object. Each query method builds a SQL string, escaping
' quoted values by doubling single quotes and adding an N prefix for SQL Server, and hands it to
' FillUsingAdapterAndReturnDataTable. The helpers PopulateDataSheet and GetOptionalProperties add
' extra columns to a component table that a query has already filled. Dispose disposes the owned
' HyDrawGenData and closes the connection.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Math
Imports System.Runtime.InteropServices
Imports HyDrawDataManagerForApp.MiscFunctions
Imports HyDrawSystem


Partial Public Class ComponentData
    Implements IDisposable

    ''' <summary>
    ''' Opened once in the constructor and shared by every query; set to Nothing by CloseConnection,
    ''' after which the queries cannot run.
    ''' </summary>
    Public oConn As OleDbConnection
    Private connectionString As String
    Public datapath As String      ' Connect to database with data.
    ''' <summary>
    ''' Replaced in the constructor by the utility's SQLComponentData value. It is used as the
    ''' Initial Catalog of the SQL Server connection and compared with PrevLibName.
    ''' </summary>
    Public g As String = "ComponentData"
    Private Caption As String = "HyDraw Data Manager"
    Private mvarHyDrawGenData As HyDrawGenData
    Private mvarErrorInConnection As Boolean = False
    Private DataFolderPath As String
    Private disposed As Boolean = False
    ''' <summary>
    ''' Shared across instances, so it remembers the last catalog whose missing database was passed
    ''' over silently when showMsg is 0.
    ''' </summary>
    Private Shared PrevLibName As String = String.Empty
    Private oResManager As New VestLocalization.ResManager

    Private Const InterfaceInternalName = "Interface"

    ' Dispose() calls this method.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' Make sure Dispose does not get called more than once, by checking 
        ' the Disposed property. 
        If Not Me.disposed Then

            If disposing Then

                ' Call Dispose(disposing) on owned objects, for example: 
                ' myOwnedObject.Dispose(disposing) 
                ' Set myOwnedObject = Nothing in Visual Basic 6.0.

                ' Release any shared resources here and set the Disposed flag.
                ' Do not Dispose managed resources in Finalize. Make sure to
                ' call Dispose instead. 

                ' Set disposed to true so that Dispose cannot get called again. 
                Me.disposed = True

            End If
        End If
        ' These steps sit outside the disposed check, so they run on each Dispose call whatever
        ' the flag or the disposing value; CloseConnection copes with a connection that is already
        ' Nothing.
        If Not (mvarHyDrawGenData Is Nothing) Then
            mvarHyDrawGenData.Dispose()
        End If

        'Finally close connection
        CloseConnection()

    End Sub

    Public Sub CloseConnection()
        ' Exceptions from closing or pool release are swallowed, so Dispose never fails here.
        Try
            If Not oConn Is Nothing Then
                oConn.Close()

                oConn = Nothing
            End If
            ' Releases pooled OLE DB resources for the process, not only this connection.
            OleDbConnection.ReleaseObjectPool()
            Log("After ComponentData Con Close")
        Catch ex As Exception

        End Try
    End Sub

    ' Call the Dispose(disposing) method for all owned objects. 
    ' Free any shared resources here.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property isDataAlreadyMigrated() As Boolean
        Get
            Dim oSQL As String = "select * from DisplayProperties"
            ' The probe only needs the DisplayProperties table to exist. Any OleDbException, such
            ' as a missing table, maps to False; other exception types propagate to the caller.
            Try
                Dim oCmd As OleDbCommand
                oCmd = New OleDbCommand(oSQL, oConn)
                oCmd.ExecuteScalar()
                oCmd = Nothing
                Return True
            Catch ex As System.Data.OleDb.OleDbException
                Return False
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Return error state during connection to data file
    ''' </summary>
    Public ReadOnly Property ErrorInDataConnection() As Boolean
        Get
            Return mvarErrorInConnection
        End Get
    End Property

    ''' <summary>
    ''' Builds the connection in three stages: read settings from the utility, build and open the
    ''' connection string, then create HyDrawGenData. Every failure path exits before the last
    ''' stage, so mvarHyDrawGenData is set only after a successful Open.
    ''' </summary>
    Public Sub New(Optional ByVal DataFolder As String = "", Optional ByVal HydrawUtility As Object = Nothing, Optional ByVal showMsg As Short = 0)
        Dim oSQLUser As String
        Dim oSQLPass As String

        ' When the caller passes no utility object, a new CUtility is created and its settings are
        ' used. The passed object is read late-bound, so it only needs matching property names.
        Try
            If HydrawUtility Is Nothing Then
                outility = New HyDrawLibraryManager_Utility.CUtility
                UseSQLLibrary = outility.UseSQLLibrary
                SQLServerName = outility.SQLServerName
                SQLUserName = outility.SQLUserName
                SQLPassword = outility.SQLPassword
                g = outility.SQLComponentData
            Else
                UseSQLLibrary = HydrawUtility.UseSQLLibrary
                SQLServerName = HydrawUtility.SQLServerName
                SQLUserName = HydrawUtility.SQLUserName
                SQLPassword = HydrawUtility.SQLPassword
                g = HydrawUtility.SQLComponentData
            End If
        Catch ex As Exception
            ' If the settings cannot be read, the code falls back to the Access file path with
            ' empty SQL credentials.
            Log("Component data Read Utility = " & ex.Message)
            UseSQLLibrary = False
            SQLServerName = String.Empty
            SQLUserName = String.Empty
            SQLPassword = String.Empty
        End Try


        Try


            If UseSQLLibrary = False Then
                ' A blank DataFolder falls back to the shared DataFodlerPath. A non-blank one is
                ' stored there, so a call with "D1" followed by a call with no folder opens
                ' D1\ComponentData.mdb both times.
                If String.IsNullOrWhiteSpace(DataFolder) = True Then DataFolder = DataFodlerPath
                DataFolderPath = DataFolder
                If DataFolder.Trim <> String.Empty Then DataFodlerPath = DataFolder
                datapath = DataFolder & "\ComponentData.mdb"
                connectionString = "Provider=Microsoft.ACE.OLEDB.16.0;OLE DB Services = -4;" & _
               "Data Source=" & datapath
            Else
                'Setting the Encryptor key
                SetEncryptor()
                ' The stored user name and password are decrypted with the encryptor set just
                ' above, then placed in the SQLOLEDB connection string.
                oSQLUser = DecryptText(SQLUserName)
                oSQLPass = DecryptText(SQLPassword)
                connectionString = "Provider=SQLOLEDB;" & _
                          "Data Source=" & SQLServerName & ";Initial Catalog=" & g & ";User ID=" & oSQLUser & ";Password=" & oSQLPass & ";"
            End If


            ' Open is the step that fails when the provider or driver is unavailable. The handlers
            ' below sort failures by exception type.
            oConn = New OleDbConnection(connectionString)

            oConn.Open()
        Catch ex As System.InvalidOperationException
            ' Catching InvalidOperationException seperately to avoid EAV exceptions 
            If Not ConnErrorMsgShown Then
                ' ConnErrorMsgShown keeps the dialog to the first failure while the flag stays
                ' set. The error state is recorded whether or not a message appears.
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & _
                           oResManager.GetString("MicrosoftAccessDatabaseEngine201064BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & _
                           oResManager.GetString("MicrosoftAccessDatabaseEngine201032BitVersionIsNotInstalledPleaseInstallTheAccessDatabaseEngineFromTheHydrawSetup"), MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
            mvarErrorInConnection = True
            Exit Sub

        Catch se As SEHException
            If Not ConnErrorMsgShown Then
                ConnErrorMsgShown = True
                If is64BitProcess Then
                    Dim oErrorString As String

                    ' In a 64-bit process the message depends on Is32BitAccess; a 32-bit process
                    ' shows the raw exception message instead.
                    If Is32BitAccess() Then
                        oErrorString = oResManager.GetString("YouAreUsing32BitMicrosoftAccessDriverIn64BitOperatingSystemPleaseReconfigure64BitMicrosoftAccessDriverAndTryAgain")
                    Else
                        oErrorString = oResManager.GetString("PleaseMakeSure32BitMicrosoftOfficeIsNotInstalledAsThisWillCauseConfigurationInconsistenciesWithThe64BitMicrosoftAccessDriverUsedInTheProgram")
                    End If

                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & _
                            Environment.NewLine & oErrorString, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                Else
                    MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & _
                       se.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")
                End If
            End If
            mvarErrorInConnection = True
            Exit Sub
        Catch ex As Exception
            ' For SQL Server, CheckDBExistence runs in both branches because VB And does not
            ' short-circuit. When the database is missing, showMsg 0 returns silently only if the
            ' catalog differs from PrevLibName, while showMsg 1 returns silently every time.
            If UseSQLLibrary = True Then
                If showMsg = 0 Then
                    If Not PrevLibName.Equals(g) And CheckDBExistence(g, oSQLUser, oSQLPass) = False Then
                        PrevLibName = g
                        Exit Sub
                    End If
                ElseIf showMsg = 1 And CheckDBExistence(g, oSQLUser, oSQLPass) = False Then
                    PrevLibName = g
                    Exit Sub
                End If
            End If

            ' Any other failure is logged, may show the shared one-time dialog, and leaves
            ' ErrorInDataConnection True.
            Log("ex" & ex.Message)
            Log(ex.StackTrace.ToString & " ERROR in Component Data Open")

            If Not ConnErrorMsgShown Then
                ConnErrorMsgShown = True
                MsgBox(oResManager.GetString("FollowingErrorOccurredWhileCreatingDatabaseConnection") & Environment.NewLine & _
                       ex.Message, MsgBoxStyle.OkOnly, "HyDraw Data Manager")

            End If
            mvarErrorInConnection = True
            Exit Sub
        End Try
        ' Reached only after a successful Open; this object is disposed in Dispose(Boolean).
        mvarHyDrawGenData = New HyDrawGenData(DataFolder, HydrawUtility, 0)

    End Sub


    ''' <summary>
    ''' Joins Components to Manufacturer for one application, with optional filters. For example,
    ''' ApplicationID 3, compTypeId "5" and manufacturer "A'B" on Access produce "... ApplicationID=
    ''' 3 And ComponentTypeID= 5 And Components.ManufacturerID=Manufacturer.ManufacturerID and
    ''' manufacturer.Manufacturer='A''B'".
    ''' </summary>
    Public Function GetComponentMindata(ByVal ApplicationID As Integer, _
                                        ByVal compTypeId As String, _
                                        ByVal manufacturer As String, _
                                        ByVal modelCode As String) As DataTable

        Dim SQLString As String

        SQLString = "Select ModelCodeID, ModelCode, BaseModel, Description, Manufacturer FROM Components, Manufacturer WHERE  Components.ApplicationID= " & ApplicationID

        ' compTypeId is compared with the number 0, so "0" skips the type filter.
        If compTypeId <> 0 Then
            SQLString = SQLString & " And ComponentTypeID= " & compTypeId
        End If

        SQLString = SQLString & " And Components.ManufacturerID=Manufacturer.ManufacturerID"

        If manufacturer <> String.Empty Then

            ' The N prefix marks a Unicode literal for SQL Server; Access gets a plain quoted
            ' literal. In both cases single quotes are doubled so the value stays one literal.
            If UseSQLLibrary = True Then
                SQLString = SQLString & " And manufacturer.Manufacturer=N'" & Replace(manufacturer, "'", "''") & "'"

            Else
                SQLString = SQLString & " and manufacturer.Manufacturer='" & Replace(manufacturer, "'", "''") & "'"
            End If

        End If

        If modelCode <> String.Empty Then
            If UseSQLLibrary = True Then
                SQLString = SQLString & " and ModelCode = N'" & Replace(modelCode, "'", "''") & "'"
            Else
                SQLString = SQLString & " and ModelCode = '" & Replace(modelCode, "'", "''") & "'"
            End If
        End If
        Return FillUsingAdapterAndReturnDataTable(SQLString, "ComponentData")
    End Function

    Public Function GetMandatoryModelData(ByVal modelCode As String) As DataTable

        Dim SQLString As String

        ' Unlike GetComponentMindata, this query has no application or type filter, so it matches
        ' the model code in every application.
        SQLString = "Select ModelCodeID, ModelCode ,BaseModel, Description, Manufacturer FROM Components,Manufacturer Where "
        SQLString = SQLString & " Components.ManufacturerID=Manufacturer.ManufacturerID"

        If UseSQLLibrary = True Then
            SQLString = SQLString & " and ModelCode = N'" & Replace(modelCode, "'", "''") & "'"
        Else
            SQLString = SQLString & " and ModelCode = '" & Replace(modelCode, "'", "''") & "'"
        End If

        Return FillUsingAdapterAndReturnDataTable(SQLString, "ComponentData")

    End Function

    Public Function GetCavities(Optional ByVal Definedby As String = "", Optional ByVal Name As String = "") As DataTable
        Dim SQLString As String

        Dim compDataTable As DataTable
        SQLString = "Select CavityNameID, CavityName ,Definedby as Category FROM CavityName"

        ' The first supplied filter opens the WHERE clause and the second joins with "and". For
        ' example, Definedby "User" and Name "Ca" give "where Definedby = 'User' and CavityName
        ' Like 'Ca%'".
        If Definedby.Trim <> String.Empty Then
            SQLString = SQLString & " where Definedby = " & "'" & Replace(Definedby, "'", "''") & "'"
            If Name.Trim <> String.Empty Then
                SQLString = SQLString & " and CavityName Like '" & Replace(Name, "'", "''") & "%'"
            End If
        Else
            If Name.Trim <> String.Empty Then
                SQLString = SQLString & " where CavityName Like '" & Replace(Name, "'", "''") & "%'"
            End If
        End If

        compDataTable = FillUsingAdapterAndReturnDataTable(SQLString, "Cavity")
        Return compDataTable
    End Function

    ''' <summary>
    ''' Returns each distinct Definedby value under the same Category alias that GetCavities uses.
    ''' </summary>
    Public Function GetCavitiesDefinedBy() As DataTable
        Dim SQLString As String
        Dim compDataTable As DataTable
        SQLString = "Select distinct Definedby as Category FROM CavityName"
        compDataTable = FillUsingAdapterAndReturnDataTable(SQLString, "Cavity")
        Return compDataTable
    End Function

    ''' <summary>
    ''' Lists each model that appears in SymbolComponentLink at least once, without repeats.
    ''' </summary>
    Private Function GetLinkedModelCodeID() As DataTable
        Dim SQLString As String
        SQLString = "SELECT distinct ModelCodeID From SymbolComponentLink "
        GetLinkedModelCodeID = FillUsingAdapterAndReturnDataTable(SQLString, "ModelCodeID")
    End Function

    Private Function GetLinkedModelCodeIDByModelFamily(ByVal BaseModel As String) As DataTable
        Dim SQLString As String
        ' Restricts the linked models to those whose Components row has the given BaseModel.
        SQLString = "SELECT distinct SL.ModelCodeID From SymbolComponentLink SL,Components C where C.ModelCodeID=SL.ModelCodeID and C.BaseModel=" & AddQuotes(BaseModel)
        GetLinkedModelCodeIDByModelFamily = FillUsingAdapterAndReturnDataTable(SQLString, "ModelCodeID")
    End Function

    Private Function GetLinkedModelCodeIDByPartNumber(ByVal PartNumber As String) As DataTable
        Dim SQLString As String
        ' Exact match on the trimmed part number; GetModelCodeIDOfPartNumber below matches by
        ' prefix instead.
        SQLString = "SELECT ModelCodeID from ComponentPartNumber where PartNumber='" & Replace(PartNumber.Trim, "'", "''") & "'"
        GetLinkedModelCodeIDByPartNumber = FillUsingAdapterAndReturnDataTable(SQLString, "ModelCodeID")
    End Function

    Private Function GetModelCodeIDOfPartNumber(ByVal oPartNumber As String) As DataTable
        Dim SQLString As String
        'PartNumbers doesn't need to be checked for Case Sensivity even for SQL search hence using Like operator
        SQLString = "SELECT ModelCodeID from ComponentPartNumber where PartNumber LIKE'" & Replace(oPartNumber.Trim, "'", "''") & "%'"
        ' A trailing % turns the trimmed text into a prefix search, so "AB" also finds "AB-12".
        GetModelCodeIDOfPartNumber = FillUsingAdapterAndReturnDataTable(SQLString, "ModelCodeID")
    End Function

    ''' <summary>
    ''' Adds a DataSheet string column and fills it for components that have a linked document. It
    ''' expects column 0 of compDataTable to hold ModelCodeID. An empty or Nothing table is left
    ''' unchanged, with no column added.
    ''' </summary>
    Private Sub PopulateDataSheet(ByRef compDataTable As DataTable)
        If Not (compDataTable Is Nothing) AndAlso compDataTable.Rows.Count > 0 Then
            Dim i As Integer
            compDataTable.Columns.Add("DataSheet", System.Type.GetType("System.String"))

            ' Collects the IDs of all rows so GetLinkDocs can fetch their links in one call.
            Dim oComponentIDs(compDataTable.Rows.Count - 1) As Integer

            For i = 0 To compDataTable.Rows.Count - 1
                oComponentIDs(i) = compDataTable.Rows(i)(0)
            Next i

            Dim oDataSheetPath As String = String.Empty
            Dim oDocLinkDataTable As DataTable = GetLinkDocs(oComponentIDs)
            Dim oCompDatasheet() As DataRow

            If Not (oDocLinkDataTable Is Nothing) AndAlso oDocLinkDataTable.Rows.Count > 0 Then
                For i = 0 To oDocLinkDataTable.Rows.Count - 1
                    Dim oModelCodeID As String
                    oModelCodeID = CStr(oDocLinkDataTable.Rows(i)("ModelCodeID"))
                    ' Only the first component row with that ModelCodeID is updated. If several
                    ' link rows share a model, the last one processed decides the path. Rows with
                    ' no link keep DBNull.
                    oCompDatasheet = compDataTable.Select("ModelCodeID='" & oModelCodeID & "'")

                    If oCompDatasheet.Length > 0 Then
                        Dim iRowIndex As Integer
                        iRowIndex = compDataTable.Rows.IndexOf(oCompDatasheet(0))
                        oDataSheetPath = GetDataSheetFilePath(oDocLinkDataTable.Rows(i))
                        compDataTable.Rows(iRowIndex)("DataSheet") = oDataSheetPath
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one column per non-mandatory property of the component type and fills it row by row. It
    ''' runs one query for each property and component pair, so 4 optional properties over 10
    ''' components make 40 queries.
    ''' </summary>
    Private Sub GetOptionalProperties(ByRef compDataTable As DataTable, ByVal compTypeId As Integer)
        'Component Type Id = 0 implies the Open by Model Code Function Which does not retrieve Optional Properties.
        If compTypeId = 0 Then Exit Sub
        If Not compDataTable Is Nothing AndAlso compDataTable.Rows.Count > 0 Then
            Dim SQLString As String
            Dim oArrColumnDatasheet(1) As DataColumn
            Dim oColumnDatasheet As DataColumn
            Dim oDataTable As DataTable

            'ModelCodeID is made the primary key of the data table
            oColumnDatasheet = compDataTable.Columns("ModelCodeID")
            ' ModelCodeID becomes the primary key, which requires its values to be unique in
            ' compDataTable.
            oColumnDatasheet.ColumnName = "ModelCodeID"
            oColumnDatasheet.DataType = System.Type.GetType("System.Int32")
            oArrColumnDatasheet(0) = oColumnDatasheet
            compDataTable.PrimaryKey = oArrColumnDatasheet

            Dim compOptionalProperty As DataTable = New DataTable
            ' Each property row supplies MandatoryItem, PropertyDataType, LinkedTableName,
            ' TableName, InternalName, InternalFieldName and UseMasterList. These drive the SQL
            ' built below.
            compOptionalProperty = GetComponentModelProperties(compTypeId)

            If compDataTable.Rows.Count > 0 Then
                For i As Integer = 0 To compOptionalProperty.Rows.Count - 1
                    If compOptionalProperty.Rows(i).Item("MandatoryItem") = False Then
                        Dim oPropertyDataTypeId As Integer
                        oPropertyDataTypeId = CInt(compOptionalProperty.Rows(i).Item("PropertyDataType").ToString)
                        'Check if it is numeric property 
                        Dim isNumericProperty As Boolean
                        isNumericProperty = IsNumericPropertyByDataType(oPropertyDataTypeId)

                        Dim CompLinkTbl As String = compOptionalProperty.Rows(i).Item("LinkedTableName").ToString
                        Dim oTableName As String = compOptionalProperty.Rows(i).Item("TableName").ToString
                        Dim oInternalName As String = compOptionalProperty.Rows(i).Item("InternalName").ToString
                        Dim oInternalFieldName As String = compOptionalProperty.Rows(i).Item("InternalFieldName").ToString

                        For iComponent As Integer = 0 To compDataTable.Rows.Count - 1
                            Dim oModelCodeID As Integer
                            oModelCodeID = CInt(compDataTable.Rows(iComponent)(0))
                            ' Without a master list, the value is read from the link table's
                            ' InternalName column. With one, the link table is joined to the
                            ' master table on the field name plus "ID". For example, CompColor,
                            ' Color, Color and ColorName with model 7 give "Select
                            ' ModelCodeID,Color as ColorName from CompColor,Color where
                            ' CompColor.ModelCodeid = 7 And Color.ColorID = CompColor.ColorID".
                            If compOptionalProperty.Rows(i).Item("UseMasterList") = False Then
                                SQLString = "Select ModelCodeID," & oInternalName & " from " & CompLinkTbl
                                SQLString = SQLString & " where " & CompLinkTbl & ".ModelCodeid = " & oModelCodeID
                            Else
                                SQLString = "Select ModelCodeID," & oInternalFieldName & " as " & oInternalName & " from " & CompLinkTbl & "," & oTableName
                                SQLString = SQLString & " where " & CompLinkTbl & ".ModelCodeid = " & oModelCodeID & " And " & oTableName & "." & oInternalFieldName & "ID = " & CompLinkTbl & "." & oInternalFieldName & "ID "
                            End If

                            oDataTable = FillUsingAdapterAndReturnDataTable(SQLString, "ComponentData")
                            If Not oDataTable Is Nothing Then
                                If oDataTable.Rows.Count > 0 Then
                                    ' A column is created only when some component actually has a
                                    ' value, so a property with no data adds no column. The column
                                    ' is named from the property row's second field while writes
                                    ' use InternalName, so both must hold the same text.
                                    If Not compDataTable.Columns.Contains(oInternalName) Then
                                        ' Checking if it is Numeric Property
                                        If isNumericProperty = True Then
                                            'adding new column numeric property
                                            compDataTable.Columns.Add(compOptionalProperty.Rows(i).Item(1).ToString, System.Type.GetType("System.Double"))
                                        Else
                                            'adding new column String property
                                            compDataTable.Columns.Add(compOptionalProperty.Rows(i).Item(1).ToString, System.Type.GetType("System.String"))
                                        End If
                                    End If
                                    ' Only the first result row is used. Values are written as
                                    ' text and converted by the column's type, Double for numeric
                                    ' properties.
                                    If Not IsYesNoProperty(oPropertyDataTypeId) Then
                                        compDataTable.Rows(iComponent)(oInternalName) = oDataTable.Rows(0)(oInternalName).ToString()
                                    Else

                                        'display value of yes/no in the current language
                                        If oDataTable.Rows(0)(oInternalName) = True Then
                                            ' Yes/No values are stored as localized display
                                            ' strings rather than as Booleans.
                                            compDataTable.Rows(iComponent)(oInternalName) = oResManager.GetString("Yes")
                                        Else
                                            compDataTable.Rows(iComponent)(oInternalName) = oResManager.GetString("No")
                                        End If
                                    End If
                                End If
                            End If
                            oDataTable = Nothing
                        Next
                    End If
                Next
            End If


        End If
    End Sub

    ''' <summary>
    ''' Tracks how many times each master table name has been seen, so repeated uses get numbered
    ''' synonyms. For "Color", the first call stores 0 and leaves SynonymsName as it was, the second
    ''' sets "Color1", and the third sets "Color2".
    ''' </summary>
    Private Function CheckInMasterTableName(ByVal PropertyMasterTableName As String, ByRef SynonymsName As String, ByRef oMasterTableName As System.Collections.Generic.Dictionary(Of String, Integer))
        Dim value As Integer = 0
        If oMasterTableName.ContainsKey(PropertyMasterTableName) Then
            value = oMasterTableName.Item(PropertyMasterTableName)
            value = value + 1
            SynonymsName = PropertyMasterTableName & value.ToString
            oMasterTableName.Item(PropertyMasterTableName) = value
        Else
            oMasterTableName.Add(PropertyMasterTableName, value)
        End If
    End Function
End Class
