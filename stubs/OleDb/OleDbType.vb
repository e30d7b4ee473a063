' Stand-in for System.Data.OleDb.OleDbType: the parameter types the library names.
Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        ''' <summary>Unicode text.</summary>
        VarWChar = 202
    End Enum

End Namespace
