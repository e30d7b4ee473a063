' Stands in for DAO (Microsoft.Office.Interop.Access.Dao, the COM library of the Access database engine).
' It works on the same database files as the OleDb stand-in: an .mdb path names a SQLite database file.
' Field properties (e.g. DisplayControl) are kept in the table MSysFieldProperties of that file.
Imports Mono.Data.Sqlite

Namespace Global.Microsoft.Office.Interop.Access.Dao

    Public Enum DataTypeEnum
        dbInteger = 3
    End Enum

    Public Class DBEngine
        Private ReadOnly mvarWorkspace As New Workspace

        Public ReadOnly Property Workspaces(ByVal index As Integer) As Workspace
            Get
                If index <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(index), "Item not found in this collection.")
                Return mvarWorkspace
            End Get
        End Property
    End Class

    Public Class Workspace
        ''' <summary>
        ''' Throws when the database file does not exist.
        ''' </summary>
        Public Function OpenDatabase(ByVal name As String) As Database
            Dim oDatabase As New Database(name)
            oDatabase.Open().Dispose()
            Return oDatabase
        End Function
    End Class

    Public Class Database
        Private ReadOnly mvarFile As String

        Friend Sub New(ByVal name As String)
            ' The OleDb stand-in's own path mapping, so both open the very same file.
            mvarFile = System.Data.OleDb.OleDbConnection.LocalPath(name)
        End Sub

        Friend Function Open() As SqliteConnection
            Dim oConn As New SqliteConnection("Data Source=" & mvarFile & ";FailIfMissing=True")
            oConn.Open()
            Return oConn
        End Function

        ''' <summary>Each call above opens and closes its own connection, so nothing stays open to close.</summary>
        Public Sub Close()
        End Sub

        Friend Function Lookup(ByVal sql As String, ByVal ParamArray values() As String) As String
            Using oConn As SqliteConnection = Open(), oCmd As New SqliteCommand(sql, oConn)
                For i As Integer = 0 To values.Length - 1
                    oCmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Dim oName As Object = oCmd.ExecuteScalar()
                If oName Is Nothing OrElse IsDBNull(oName) Then Throw New InvalidOperationException("Item not found in this collection.")
                Return CStr(oName)
            End Using
        End Function

        ''' <summary>
        ''' The table of that name (case ignored); throws when there is none.
        ''' </summary>
        Public ReadOnly Property TableDefs(ByVal name As String) As TableDef
            Get
                Return New TableDef(Me, Lookup("SELECT name FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", name))
            End Get
        End Property
    End Class

    Public Class TableDef
        Private ReadOnly mvarDatabase As Database
        Private ReadOnly mvarName As String

        Friend Sub New(ByVal oDatabase As Database, ByVal name As String)
            mvarDatabase = oDatabase
            mvarName = name
        End Sub

        ''' <summary>
        ''' The column of that name (case ignored); throws when there is none.
        ''' </summary>
        Public ReadOnly Property Fields(ByVal name As String) As Field
            Get
                Return New Field(mvarDatabase, mvarName, mvarDatabase.Lookup("SELECT name FROM pragma_table_info(@p0) WHERE name = @p1 COLLATE NOCASE", mvarName, name))
            End Get
        End Property
    End Class

    Public Class Field
        Public ReadOnly Properties As Properties

        Friend Sub New(ByVal oDatabase As Database, ByVal tableName As String, ByVal name As String)
            Properties = New Properties(oDatabase, tableName, name)
        End Sub

        Public Function CreateProperty(ByVal name As String, ByVal type As DataTypeEnum, ByVal value As Object) As [Property]
            Return New [Property] With {.Name = name, .Type = type, .Value = value}
        End Function
    End Class

    Public Class [Property]
        Public Name As String
        Public Type As DataTypeEnum
        Public Value As Object
    End Class

    Public Class Properties
        Private ReadOnly mvarDatabase As Database
        Private ReadOnly mvarTable As String
        Private ReadOnly mvarField As String

        Friend Sub New(ByVal oDatabase As Database, ByVal tableName As String, ByVal fieldName As String)
            mvarDatabase = oDatabase
            mvarTable = tableName
            mvarField = fieldName
        End Sub

        ''' <summary>
        ''' Stores the property with the field; throws when the field already has a property of that name.
        ''' </summary>
        Public Sub Append(ByVal oProperty As [Property])
            Using oConn As SqliteConnection = mvarDatabase.Open()
                Using oCmd As New SqliteCommand("CREATE TABLE IF NOT EXISTS MSysFieldProperties (TableName TEXT COLLATE NOCASE, FieldName TEXT COLLATE NOCASE, " &
                                                "PropertyName TEXT COLLATE NOCASE, PropertyType INTEGER, PropertyValue, PRIMARY KEY (TableName, FieldName, PropertyName))", oConn)
                    oCmd.ExecuteNonQuery()
                End Using
                Using oCmd As New SqliteCommand("INSERT INTO MSysFieldProperties VALUES (@t, @f, @n, @y, @v)", oConn)
                    oCmd.Parameters.AddWithValue("@t", mvarTable)
                    oCmd.Parameters.AddWithValue("@f", mvarField)
                    oCmd.Parameters.AddWithValue("@n", oProperty.Name)
                    oCmd.Parameters.AddWithValue("@y", CInt(oProperty.Type))
                    oCmd.Parameters.AddWithValue("@v", oProperty.Value)
                    oCmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub
    End Class

End Namespace
