' Stand-in for System.Data.OleDb.OleDbDataAdapter: fills a DataTable from an OleDbCommand (see
' OleDbCommand.vb).
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbDataAdapter
        Implements IDisposable

        Private mvarSelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            mvarSelectCommand = selectCommand
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            mvarSelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        ''' <summary>
        ''' Adds the rows, and the columns the table lacks; returns the number of rows. A closed
        ''' connection is opened for the fill and closed again.
        ''' </summary>
        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Dim oConn As OleDbConnection = mvarSelectCommand.Connection
            Dim opened As Boolean = oConn IsNot Nothing AndAlso oConn.State = ConnectionState.Closed
            If opened Then oConn.Open()
            Try
                Return mvarSelectCommand.Run(False, "Fill").Fill(dataTable)
            Finally
                If opened Then oConn.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mvarSelectCommand = Nothing
        End Sub

    End Class

End Namespace
