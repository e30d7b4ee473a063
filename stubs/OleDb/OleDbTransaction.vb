' Stand-in for System.Data.OleDb.OleDbTransaction: a local transaction on the SQLite database
' behind an OleDbConnection (see OleDbConnection.vb).
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Unlike System.Data.OleDb.OleDbTransaction, this stub has no Connection or IsolationLevel
    ''' property and no Begin method for nested transactions.
    ''' </summary>
    Public NotInheritable Class OleDbTransaction
        Implements IDisposable

        Private mvarConnection As OleDbConnection

        Friend Sub New(ByVal oConn As OleDbConnection)
            mvarConnection = oConn
            Run("BEGIN")
        End Sub

        Public Sub Commit()
            Finish("COMMIT")
        End Sub

        Public Sub Rollback()
            Finish("ROLLBACK")
        End Sub

        ''' <summary>A transaction left open is rolled back.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If mvarConnection IsNot Nothing Then Rollback()
        End Sub

        Private Sub Finish(ByVal sql As String)
            If mvarConnection Is Nothing Then Throw New InvalidOperationException("This OleDbTransaction has completed; it is no longer usable.")
            Try
                Run(sql)
            Catch ex As OleDbException When sql = "ROLLBACK" AndAlso ex.Message.Contains("no transaction is active")
                ' SQLite had already rolled back after an error.
            Finally
                mvarConnection.oTransaction = Nothing
                mvarConnection = Nothing
            End Try
        End Sub

        Private Sub Run(ByVal sql As String)
            Try
                Using oCmd As New SqliteCommand(sql, mvarConnection.oSqlite)
                    oCmd.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Sub

    End Class

End Namespace
