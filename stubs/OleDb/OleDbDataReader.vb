' Stand-in for System.Data.OleDb.OleDbDataReader: the rows of one query on the SQLite database
' behind an OleDbConnection, read at once and typed as the Access engine types them (Long as
' Integer, Yes/No as Boolean, Date as DateTime, ...).
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Only Read, HasRows, the two indexers, GetSchemaTable, Close and Dispose are public here; the
    ''' real reader also has typed getters such as GetString and GetInt32, plus IsDBNull, GetOrdinal
    ''' and NextResult.
    ''' </summary>
    Public NotInheritable Class OleDbDataReader
        Implements IDisposable

        Private mvarNames As New List(Of String)
        Private mvarDeclared As New List(Of String)
        Private mvarTypes As New List(Of Type)
        Private mvarRows As New List(Of Object())
        Private mvarRow As Integer = -1
        Private mvarClosed As Boolean
        ''' <summary>
        ''' This is a Friend field here, while the public reader offers RecordsAffected as a
        ''' read-only property that callers outside the assembly can read.
        ''' </summary>
        Friend RecordsAffected As Integer = -1

        ''' <summary>Reads all of oReader (its columns only when schemaOnly); Nothing gives no result.</summary>
        Friend Sub New(ByVal oReader As SqliteDataReader, ByVal schemaOnly As Boolean)
            If oReader Is Nothing Then Return
            For i As Integer = 0 To oReader.FieldCount - 1
                mvarNames.Add(oReader.GetName(i))
                mvarDeclared.Add(oReader.GetDataTypeName(i))
                mvarTypes.Add(AccessType(mvarDeclared(i)))
            Next
            ' Access names a column that occurs twice after its table: A.ID and B.ID.
            If mvarNames.Distinct(StringComparer.OrdinalIgnoreCase).Count() < mvarNames.Count Then
                Dim oSchema As DataTable = oReader.GetSchemaTable()
                For i As Integer = 0 To mvarNames.Count - 1
                    Dim name As String = mvarNames(i)
                    Dim table As String = Convert.ToString(oSchema.Rows(i)("BaseTableName"))
                    If table <> "" AndAlso mvarNames.Where(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase)).Count() > 1 Then mvarNames(i) = table & "." & name
                Next
            End If
            If schemaOnly Then Return
            While oReader.Read()
                Dim values(mvarNames.Count - 1) As Object
                For i As Integer = 0 To values.Length - 1
                    values(i) = RawValue(oReader, i)
                Next
                mvarRows.Add(values)
            End While
            While oReader.NextResult()
            End While
            For i As Integer = 0 To mvarNames.Count - 1
                If mvarTypes(i) Is Nothing Then mvarTypes(i) = ValueType(i)
                For Each values As Object() In mvarRows
                    values(i) = ToAccess(values(i), mvarTypes(i))
                Next
            Next
        End Sub

        Public Function Read() As Boolean
            If mvarClosed Then Throw New InvalidOperationException("Invalid attempt to call Read when reader is closed.")
            If mvarRow >= mvarRows.Count Then Return False
            mvarRow += 1
            Return mvarRow < mvarRows.Count
        End Function

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return mvarRows.Count > 0
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                If mvarRow < 0 OrElse mvarRow >= mvarRows.Count Then Throw New InvalidOperationException("No data exists for the row/column.")
                Return mvarRows(mvarRow)(ordinal)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Dim i As Integer = mvarNames.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New IndexOutOfRangeException(name)
                Return Item(i)
            End Get
        End Property

        ''' <summary>One row per column: ColumnName, ColumnOrdinal, ColumnSize, DataType.</summary>
        Public Function GetSchemaTable() As DataTable
            ' The real schema table also carries columns such as NumericPrecision, AllowDBNull,
            ' IsKey, IsAutoIncrement and BaseTableName, and code that reads them finds no such
            ' column here.
            Dim dt As New DataTable("SchemaTable")
            dt.Columns.Add("ColumnName", GetType(String))
            dt.Columns.Add("ColumnOrdinal", GetType(Integer))
            dt.Columns.Add("ColumnSize", GetType(Integer))
            dt.Columns.Add("DataType", GetType(Type))
            For i As Integer = 0 To mvarNames.Count - 1
                dt.Rows.Add(mvarNames(i), i, ColumnSize(mvarDeclared(i)), If(mvarTypes(i), GetType(Object)))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' FieldCount is Friend here but public on the real reader.
        ''' </summary>
        Friend ReadOnly Property FieldCount() As Integer
            Get
                Return mvarNames.Count
            End Get
        End Property

        Public Sub Close()
            mvarClosed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>Adds the rows to dt, and the columns that dt lacks; returns the number of rows.</summary>
        Friend Function Fill(ByVal dt As DataTable) As Integer
            For i As Integer = 0 To mvarNames.Count - 1
                If Not dt.Columns.Contains(mvarNames(i)) Then dt.Columns.Add(mvarNames(i), If(mvarTypes(i), GetType(String)))
            Next
            dt.BeginLoadData()
            For Each values As Object() In mvarRows
                Dim oRow As DataRow = dt.NewRow()
                For i As Integer = 0 To values.Length - 1
                    oRow(mvarNames(i)) = values(i)
                Next
                dt.Rows.Add(oRow)
            Next
            dt.EndLoadData()
            Return mvarRows.Count
        End Function

        ''' <summary>The .NET type Access gives a column of the declared type; Nothing for an expression.</summary>
        Friend Shared Function AccessType(ByVal declared As String) As Type
            Dim name As String = If(declared, "").Split("("c)(0).Trim().ToUpperInvariant()
            Select Case name
                Case ""
                    Return Nothing
                Case "COUNTER", "AUTOINCREMENT", "IDENTITY", "LONG", "INTEGER", "INT", "MEDIUMINT"
                    Return GetType(Integer)
                Case "SMALLINT", "SHORT"
                    Return GetType(Short)
                Case "TINYINT", "BYTE"
                    Return GetType(Byte)
                Case "BIGINT"
                    Return GetType(Long)
                Case "DOUBLE", "FLOAT", "NUMBER"
                    Return GetType(Double)
                Case "REAL", "SINGLE"
                    Return GetType(Single)
                Case "MONEY", "CURRENCY", "DECIMAL", "NUMERIC"
                    Return GetType(Decimal)
                Case "YESNO", "LOGICAL", "BIT", "BOOL", "BOOLEAN"
                    Return GetType(Boolean)
                Case "DATE", "DATETIME", "TIME", "TIMESTAMP", "SMALLDATETIME"
                    Return GetType(DateTime)
                Case "GUID", "UNIQUEIDENTIFIER"
                    Return GetType(Guid)
                Case "BLOB", "BINARY", "VARBINARY", "IMAGE", "LONGBINARY", "OLEOBJECT"
                    Return GetType(Byte())
            End Select
            Return GetType(String)
        End Function

        ''' <summary>Text: the declared length, else 255 as in Access; other types: their width in bytes.</summary>
        Friend Shared Function ColumnSize(ByVal declared As String) As Integer
            Dim t As Type = AccessType(declared)
            If t Is GetType(String) Then
                Dim open As Integer = declared.IndexOf("("c)
                Dim size As Integer
                If open > 0 AndAlso Integer.TryParse(declared.Substring(open + 1).Split(")"c, ","c)(0), size) Then Return size
                Return 255
            End If
            If t Is Nothing OrElse t Is GetType(Byte()) Then Return Integer.MaxValue
            If t Is GetType(Boolean) Then Return 2
            If t Is GetType(Guid) Then Return 16
            If t Is GetType(DateTime) OrElse t Is GetType(Decimal) Then Return 8
            Return Runtime.InteropServices.Marshal.SizeOf(t)
        End Function

        ''' <summary>The stored value; text that does not parse as the declared type stays text.</summary>
        Private Shared Function RawValue(ByVal oReader As SqliteDataReader, ByVal i As Integer) As Object
            Try
                Return oReader.GetValue(i)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                Return oReader.GetString(i)
            End Try
        End Function

        ''' <summary>For an expression column: Integer where every value fits one, else the values' type.</summary>
        Private Function ValueType(ByVal i As Integer) As Type
            Dim values = mvarRows.Select(Function(r) r(i)).Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v)).ToList()
            If values.Count = 0 Then Return GetType(String)
            If values.All(Function(v) TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue) Then Return GetType(Integer)
            If values.All(Function(v) v.GetType() Is values(0).GetType()) Then Return values(0).GetType()
            Return GetType(Object)
        End Function

        Private Shared Function ToAccess(ByVal value As Object, ByVal t As Type) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            If t Is GetType(Object) OrElse value.GetType() Is t Then Return value
            Try
                If t Is GetType(Guid) Then Return If(TypeOf value Is Byte(), New Guid(DirectCast(value, Byte())), New Guid(value.ToString()))
                If t Is GetType(DateTime) AndAlso TypeOf value Is String Then Return DateTime.Parse(CStr(value), CultureInfo.CurrentCulture)
                If t Is GetType(Boolean) AndAlso TypeOf value Is String Then Return CBool(value)
                Return Convert.ChangeType(value, t, CultureInfo.InvariantCulture)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                ' A value that Access could not have stored in the column (such as '' in a number
                ' column) reads as no value.
                Return DBNull.Value
            End Try
        End Function

    End Class

End Namespace
