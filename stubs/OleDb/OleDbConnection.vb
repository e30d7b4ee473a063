' Stand-in for System.Data.OleDb.OleDbConnection (Mono has none that works) with the providers the
' library names: Microsoft.ACE.OLEDB (an .mdb/.accdb path is a SQLite database file; an Excel
' workbook with "Extended Properties=excel 8.0" is read through ExcelDataReader, each sheet a table
' [Sheet$]) and SQLOLEDB (Data Source is a folder on this machine, each catalog a SQLite file
' <catalog>.mdb in it). The work is handed on to SQLite through Mono.Data.Sqlite.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbConnection
        Implements IDisposable

        Private mvarConnectionString As String
        Private mvarState As ConnectionState = ConnectionState.Closed
        Friend oSqlite As SqliteConnection
        Friend oTransaction As OleDbTransaction
        ''' <summary>SQLOLEDB only: the folder that holds the catalogs, and the open catalog.</summary>
        Friend ServerFolder As String
        Friend Catalog As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            mvarConnectionString = connectionString
        End Sub

        Public Property ConnectionString() As String
            Get
                Return If(mvarConnectionString, String.Empty)
            End Get
            Set(ByVal value As String)
                If mvarState <> ConnectionState.Closed Then Throw New InvalidOperationException("Not allowed to change the 'ConnectionString' property. The connection's current state is open.")
                mvarConnectionString = value
            End Set
        End Property

        Public ReadOnly Property State() As ConnectionState
            Get
                Return mvarState
            End Get
        End Property

        Public Sub Open()
            If mvarState <> ConnectionState.Closed Then Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            Dim oBuilder As New Common.DbConnectionStringBuilder()
            oBuilder.ConnectionString = ConnectionString
            ' Only Provider, Data Source, Initial Catalog and Extended Properties are read. Other
            ' keys, such as User ID, Password or Mode, are ignored in this stub, while the real
            ' providers act on them, so a wrong password still opens the database.
            Dim provider As String = Setting(oBuilder, "Provider").ToLowerInvariant()
            Dim source As String = Setting(oBuilder, "Data Source")
            If provider = String.Empty Then Throw New InvalidOperationException("An OLE DB Provider was not specified in the ConnectionString.  An example would be, 'Provider=SQLOLEDB;'.")
            OleDbSqlTranslator.RegisterFunctions()
            Dim file As String
            If provider.StartsWith("microsoft.ace.oledb") OrElse provider.StartsWith("microsoft.jet.oledb") Then
                file = LocalPath(source)
                If Not IO.File.Exists(file) Then Throw New OleDbException("Could not find file '" & source & "'.", Nothing)
                If Setting(oBuilder, "Extended Properties").ToLowerInvariant().Contains("excel") Then
                    ' The sheets are copied into an in-memory database, so rows inserted or
                    ' updated through this connection never reach the workbook, unlike the ACE
                    ' provider, which writes such changes to the file.
                    oSqlite = New SqliteConnection("Data Source=:memory:;Version=3;")
                    oSqlite.Open()
                    ReadWorkbook(file)
                    mvarState = ConnectionState.Open
                    Return
                End If
            ElseIf provider = "sqloledb" Then
                ServerFolder = LocalPath(source)
                If source = String.Empty OrElse Not Directory.Exists(ServerFolder) Then
                    ServerFolder = Nothing
                    Throw New OleDbException("[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied.", Nothing)
                End If
                Catalog = Setting(oBuilder, "Initial Catalog")
                If Catalog = String.Empty Then Catalog = "master"
                ' Here master is an empty in-memory database, unlike SQL Server, whose master
                ' catalog holds the system tables and views.
                file = If(Catalog.ToLowerInvariant() = "master", ":memory:", CatalogFile(Catalog))
                If file <> ":memory:" AndAlso Not IO.File.Exists(file) Then Throw New OleDbException("Cannot open database """ & Catalog & """ requested by the login. The login failed.", Nothing)
            Else
                Throw New InvalidOperationException("The '" & Setting(oBuilder, "Provider") & "' provider is not registered on the local machine.")
            End If
            oSqlite = New SqliteConnection("Data Source=" & file & ";Version=3;Default Timeout=5;")
            Try
                oSqlite.Open()
                ' A file that is not a database fails here, as Access refuses it on open.
                Using oCmd As New SqliteCommand("PRAGMA schema_version", oSqlite)
                    oCmd.ExecuteScalar()
                End Using
            Catch ex As SqliteException
                oSqlite.Dispose()
                oSqlite = Nothing
                Throw New OleDbException("Unrecognized database format '" & source & "'.", ex)
            End Try
            mvarState = ConnectionState.Open
        End Sub

        Public Sub Close()
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            If oSqlite IsNot Nothing Then
                oSqlite.Dispose()
                oSqlite = Nothing
            End If
            ServerFolder = Nothing
            Catalog = Nothing
            mvarState = ConnectionState.Closed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            If mvarState <> ConnectionState.Open Then Throw New InvalidOperationException("BeginTransaction requires an open and available Connection. The connection's current state is closed.")
            If oTransaction IsNot Nothing Then Throw New InvalidOperationException("OleDbConnection does not support parallel transactions.")
            oTransaction = New OleDbTransaction(Me)
            Return oTransaction
        End Function

        ''' <summary>Connections are not pooled here, so there is no pool to release.</summary>
        Public Shared Sub ReleaseObjectPool()
        End Sub

        Public Function GetSchema() As DataTable
            Return GetSchema("MetaDataCollections", Nothing)
        End Function

        Public Function GetSchema(ByVal collectionName As String) As DataTable
            Return GetSchema(collectionName, Nothing)
        End Function

        ''' <summary>
        ''' The collections MetaDataCollections, Tables and Columns; restrictions are catalog,
        ''' schema, table name and table type (Tables) or column name (Columns).
        ''' </summary>
        Public Function GetSchema(ByVal collectionName As String, ByVal restrictionValues() As String) As DataTable
            If mvarState <> ConnectionState.Open Then Throw New InvalidOperationException("Invalid operation. The connection is closed.")
            ' Only the three collections below exist, unlike the public class, which also offers
            ' others such as Indexes, Procedures and DataTypes. The catalog and schema
            ' restrictions are ignored, and TABLE_CATALOG and TABLE_SCHEMA are always null.
            Dim restrictions(3) As String
            If restrictionValues IsNot Nothing Then Array.Copy(restrictionValues, restrictions, Math.Min(4, restrictionValues.Length))
            Dim dt As New DataTable(collectionName)
            Select Case collectionName.ToLowerInvariant()
                Case "metadatacollections"
                    dt.Columns.Add("CollectionName", GetType(String))
                    dt.Columns.Add("NumberOfRestrictions", GetType(Integer))
                    dt.Columns.Add("NumberOfIdentifierParts", GetType(Integer))
                    dt.Rows.Add("MetaDataCollections", 0, 0)
                    dt.Rows.Add("Tables", 4, 3)
                    dt.Rows.Add("Columns", 4, 4)
                Case "tables"
                    For Each c As String In {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
                        dt.Columns.Add(c, GetType(String))
                    Next
                    For Each t As String() In Tables()
                        If (restrictions(2) Is Nothing OrElse String.Equals(restrictions(2), t(0), StringComparison.OrdinalIgnoreCase)) AndAlso (restrictions(3) Is Nothing OrElse String.Equals(restrictions(3), t(1), StringComparison.OrdinalIgnoreCase)) Then dt.Rows.Add(Nothing, Nothing, t(0), t(1))
                    Next
                Case "columns"
                    For Each c As String In {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME"}
                        dt.Columns.Add(c, GetType(String))
                    Next
                    ' The Columns table has only these seven columns, while the public class also
                    ' returns DATA_TYPE, COLUMN_DEFAULT and others, so reading those from a row
                    ' throws here.
                    dt.Columns.Add("ORDINAL_POSITION", GetType(Long))
                    dt.Columns.Add("IS_NULLABLE", GetType(Boolean))
                    dt.Columns.Add("CHARACTER_MAXIMUM_LENGTH", GetType(Long))
                    For Each t As String() In Tables()
                        If restrictions(2) IsNot Nothing AndAlso Not String.Equals(restrictions(2), t(0), StringComparison.OrdinalIgnoreCase) Then Continue For
                        Using oCmd As New SqliteCommand("PRAGMA table_info(" & OleDbSqlTranslator.QuoteName(t(0)) & ")", oSqlite)
                            Using oReader As SqliteDataReader = oCmd.ExecuteReader()
                                While oReader.Read()
                                    Dim name As String = oReader.GetString(1)
                                    If restrictions(3) IsNot Nothing AndAlso Not String.Equals(restrictions(3), name, StringComparison.OrdinalIgnoreCase) Then Continue While
                                    Dim declared As String = oReader.GetString(2)
                                    Dim size As Object = DBNull.Value
                                    If OleDbDataReader.AccessType(declared) Is GetType(String) Then size = OleDbDataReader.ColumnSize(declared)
                                    dt.Rows.Add(Nothing, Nothing, t(0), name, oReader.GetInt64(0) + 1, oReader.GetInt64(3) = 0, size)
                                End While
                            End Using
                        End Using
                    Next
                Case Else
                    Throw New ArgumentException("The requested collection (" & collectionName & ") is not defined.")
            End Select
            Return dt
        End Function

        ''' <summary>Name and type (TABLE or VIEW) of each table.</summary>
        Private Function Tables() As List(Of String())
            Dim list As New List(Of String())
            Using oCmd As New SqliteCommand("SELECT name, upper(type) FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' ORDER BY name", oSqlite)
                Using oReader As SqliteDataReader = oCmd.ExecuteReader()
                    While oReader.Read()
                        list.Add({oReader.GetString(0), oReader.GetString(1)})
                    End While
                End Using
            End Using
            Return list
        End Function

        ''' <summary>The SQLite file of a catalog in the server folder.</summary>
        Friend Function CatalogFile(ByVal name As String) As String
            Return LocalPath(Path.Combine(ServerFolder, name & ".mdb"))
        End Function

        ''' <summary>Each sheet becomes a table [Sheet$]; its first row names the columns.</summary>
        Private Sub ReadWorkbook(ByVal file As String)
            Using oStream As FileStream = IO.File.Open(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using oExcel As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(oStream)
                    Do
                        Dim rows As New List(Of Object())
                        While oExcel.Read()
                            Dim values(oExcel.FieldCount - 1) As Object
                            For i As Integer = 0 To values.Length - 1
                                values(i) = oExcel.GetValue(i)
                            Next
                            rows.Add(values)
                        End While
                        If rows.Count = 0 Then Continue Do
                        ' The first row always names the columns, since the HDR setting in
                        ' Extended Properties is not read, whereas the ACE provider takes HDR=NO
                        ' to mean the first row is data.
                        Dim names As New List(Of String), types As New List(Of String)
                        For i As Integer = 0 To rows(0).Length - 1
                            Dim col As Integer = i
                            Dim header As String = If(rows(0)(i) Is Nothing, "", rows(0)(i).ToString())
                            names.Add(OleDbSqlTranslator.QuoteName(If(header = "" OrElse names.Contains(OleDbSqlTranslator.QuoteName(header)), "F" & (i + 1), header)))
                            Dim kinds = rows.Skip(1).Select(Function(v) v(col)).Where(Function(v) v IsNot Nothing).Select(Function(v) v.GetType()).Distinct().ToList()
                            types.Add(If(kinds.Count = 1 AndAlso kinds(0) Is GetType(Double), "DOUBLE", If(kinds.Count = 1 AndAlso kinds(0) Is GetType(DateTime), "DATE", If(kinds.Count = 1 AndAlso kinds(0) Is GetType(Boolean), "YESNO", "TEXT"))))
                        Next
                        Dim table As String = OleDbSqlTranslator.QuoteName(oExcel.Name & "$")
                        Using oCmd As New SqliteCommand("CREATE TABLE " & table & " (" & String.Join(", ", names.Select(Function(n, i) n & " " & types(i))) & ")", oSqlite)
                            oCmd.ExecuteNonQuery()
                        End Using
                        For Each values As Object() In rows.Skip(1)
                            Using oCmd As New SqliteCommand("INSERT INTO " & table & " VALUES (" & String.Join(", ", names.Select(Function(n) "?")) & ")", oSqlite)
                                For Each v As Object In values
                                    If TypeOf v Is DateTime Then v = CDate(v).ToString(OleDbSqlTranslator.IsoFormat, Globalization.CultureInfo.InvariantCulture)
                                    oCmd.Parameters.Add(New SqliteParameter() With {.Value = If(v, DBNull.Value)})
                                Next
                                oCmd.ExecuteNonQuery()
                            End Using
                        Next
                    Loop While oExcel.NextResult()
                End Using
            End Using
        End Sub

        Private Shared Function Setting(ByVal oBuilder As Common.DbConnectionStringBuilder, ByVal key As String) As String
            Dim value As Object = Nothing
            If oBuilder.TryGetValue(key, value) Then Return Convert.ToString(value).Trim()
            Return String.Empty
        End Function

        ''' <summary>
        ''' The path with this system's separators; where no entry has the exact name, the one
        ''' whose name differs only in case (Windows names ignore case).
        ''' </summary>
        Friend Shared Function LocalPath(ByVal p As String) As String
            If Path.DirectorySeparatorChar = "\"c OrElse String.IsNullOrEmpty(p) Then Return p
            p = p.Replace("\"c, "/"c)
            If IO.File.Exists(p) OrElse Directory.Exists(p) Then Return p
            Dim parent As String = Path.GetDirectoryName(p)
            If String.IsNullOrEmpty(parent) OrElse parent = p Then Return p
            parent = LocalPath(parent)
            Dim name As String = Path.GetFileName(p)
            If Directory.Exists(parent) Then
                For Each entry As String In Directory.GetFileSystemEntries(parent)
                    If String.Equals(Path.GetFileName(entry), name, StringComparison.OrdinalIgnoreCase) Then Return entry
                Next
            End If
            Return Path.Combine(parent, name)
        End Function

    End Class

End Namespace
