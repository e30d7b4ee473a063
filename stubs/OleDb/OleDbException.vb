' Stand-in for System.Data.OleDb.OleDbException: every error of the database engine (see
' OleDbConnection.vb) reaches the caller as this type, as it does from the Access engine.
Namespace Global.System.Data.OleDb

    <Serializable>
    Public NotInheritable Class OleDbException
        Inherits Common.DbException

        Friend Sub New(ByVal message As String, ByVal inner As Exception)
            ' E_FAIL, the code the Access engine reports with its errors
            MyBase.New(message, inner)
            HResult = &H80004005
        End Sub

    End Class

End Namespace
