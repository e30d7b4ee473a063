' Stand-in for System.Data.OleDb.OleDbParameter: one value bound to a "?" (or @name) placeholder,
' by position as OLE DB binds them (see OleDbCommand.vb).
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbParameter

        Private mvarName As String
        Private mvarType As OleDbType?
        Private mvarValue As Object

        Friend Sub New(ByVal name As String, ByVal type As OleDbType?, ByVal value As Object)
            mvarName = name
            mvarType = type
            mvarValue = value
        End Sub

        Public ReadOnly Property ParameterName() As String
            Get
                Return mvarName
            End Get
        End Property

        Public Property Value() As Object
            Get
                Return mvarValue
            End Get
            Set(ByVal value As Object)
                mvarValue = value
            End Set
        End Property

        ''' <summary>The value as SQLite stores it: text for VarWChar, dates as ISO text, Nothing as NULL.</summary>
        Friend Function BoundValue() As Object
            If mvarValue Is Nothing OrElse IsDBNull(mvarValue) Then Return DBNull.Value
            If mvarType.HasValue AndAlso mvarType.Value = OleDbType.VarWChar Then Return Convert.ToString(mvarValue)
            If TypeOf mvarValue Is DateTime Then Return CDate(mvarValue).ToString(OleDbSqlTranslator.IsoFormat, Globalization.CultureInfo.InvariantCulture)
            Return mvarValue
        End Function

    End Class

End Namespace
