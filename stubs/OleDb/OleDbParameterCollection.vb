' Stand-in for System.Data.OleDb.OleDbParameterCollection: the parameters of an OleDbCommand, in
' placeholder order.
Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbParameterCollection

        Private mvarList As New List(Of OleDbParameter)

        Public Function Add(ByVal parameterName As String, ByVal oleDbType As OleDbType) As OleDbParameter
            Dim oParam As New OleDbParameter(parameterName, oleDbType, Nothing)
            mvarList.Add(oParam)
            Return oParam
        End Function

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim oParam As New OleDbParameter(parameterName, Nothing, value)
            mvarList.Add(oParam)
            Return oParam
        End Function

        ''' <summary>
        ''' Friend here; the real collection exposes Count and an indexer publicly instead.
        ''' </summary>
        Friend ReadOnly Property Items() As List(Of OleDbParameter)
            Get
                Return mvarList
            End Get
        End Property

    End Class

End Namespace
