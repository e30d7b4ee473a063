' Stand-in for System.Data.OleDb.OleDbCommand: runs one Jet SQL (or, for SQLOLEDB, T-SQL) statement
' on the SQLite database behind an OleDbConnection, after OleDbSqlTranslator has put it into
' SQLite's terms. Parameters bind by position; every engine error comes out as OleDbException.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbCommand
        Implements IDisposable

        Private mvarCommandText As String
        Private mvarConnection As OleDbConnection
        Private mvarTransaction As OleDbTransaction
        Private mvarParameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            mvarCommandText = cmdText
            mvarConnection = connection
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection, ByVal transaction As OleDbTransaction)
            Me.New(cmdText, connection)
            mvarTransaction = transaction
        End Sub

        Public Property CommandText() As String
            Get
                Return If(mvarCommandText, String.Empty)
            End Get
            Set(ByVal value As String)
                mvarCommandText = value
            End Set
        End Property

        Public Property Transaction() As OleDbTransaction
            Get
                Return mvarTransaction
            End Get
            Set(ByVal value As OleDbTransaction)
                mvarTransaction = value
            End Set
        End Property

        Public ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return mvarParameters
            End Get
        End Property

        ''' <summary>
        ''' Unlike the public class, Connection here is neither public nor settable, so only the
        ''' constructors set it; a command made with the parameterless constructor has no
        ''' connection, and every Execute call on it throws.
        ''' </summary>
        Friend ReadOnly Property Connection() As OleDbConnection
            Get
                Return mvarConnection
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Run(False, "ExecuteNonQuery").RecordsAffected
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is no row.</summary>
        Public Function ExecuteScalar() As Object
            Dim oReader As OleDbDataReader = Run(False, "ExecuteScalar")
            If oReader.Read() Then Return oReader(0)
            Return Nothing
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return Run(False, "ExecuteReader")
        End Function

        ''' <summary>With CommandBehavior.SchemaOnly the reader holds the columns only.</summary>
        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            ' Only SchemaOnly is honoured here. Other flags such as CloseConnection are ignored,
            ' whereas the public class closes the connection when a reader opened with
            ' CloseConnection is closed.
            Return Run((behavior And CommandBehavior.SchemaOnly) <> 0, "ExecuteReader")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mvarConnection = Nothing
        End Sub

        Friend Function Run(ByVal schemaOnly As Boolean, ByVal method As String) As OleDbDataReader
            If mvarConnection Is Nothing Then Throw New InvalidOperationException(method & ": Connection property has not been initialized.")
            If mvarConnection.State <> ConnectionState.Open Then Throw New InvalidOperationException(method & " requires an open and available Connection. The connection's current state is closed.")
            If mvarTransaction IsNot mvarConnection.oTransaction Then
                If mvarTransaction Is Nothing Then Throw New InvalidOperationException(method & " requires the command to have a transaction when the connection assigned to the command is in a pending local transaction.  The Transaction property of the command has not been initialized.")
                Throw New InvalidOperationException("The transaction is either not associated with the current connection or has been completed.")
            End If
            If CommandText.Trim() = String.Empty Then Throw New InvalidOperationException(method & ": CommandText property has not been initialized")
            Try
                Dim sql As String = OleDbSqlTranslator.Prepare(mvarConnection, CommandText)
                If sql Is Nothing Then Return New OleDbDataReader(Nothing, True) With {.RecordsAffected = 0}
                Dim before As Long = TotalChanges()
                Dim oResult As OleDbDataReader
                Using oCmd As New SqliteCommand(sql, mvarConnection.oSqlite)
                    For Each oParam As OleDbParameter In mvarParameters.Items
                        oCmd.Parameters.Add(New SqliteParameter() With {.Value = oParam.BoundValue()})
                    Next
                    Using oReader As SqliteDataReader = oCmd.ExecuteReader(If(schemaOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default))
                        oResult = New OleDbDataReader(oReader, schemaOnly)
                    End Using
                End Using
                ' Rows changed by INSERT, UPDATE or DELETE; -1 for a query, 0 for DDL.
                oResult.RecordsAffected = If(oResult.FieldCount > 0, -1, CInt(TotalChanges() - before))
                Return oResult
            Catch ex As OleDbException
                Throw
            Catch ex As Exception
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Private Function TotalChanges() As Long
            Using oCmd As New SqliteCommand("SELECT total_changes()", mvarConnection.oSqlite)
                Return Convert.ToInt64(oCmd.ExecuteScalar())
            End Using
        End Function

    End Class

End Namespace
