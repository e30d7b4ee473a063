' Stand-in for the SQL dialects behind System.Data.OleDb: the Access database engine's Jet SQL
' (Provider=Microsoft.ACE.OLEDB) and, for Provider=SQLOLEDB, SQL Server's T-SQL. It turns the SQL
' that the library sends into SQLite's dialect, and carries out itself the statements that SQLite
' has no form for (ALTER COLUMN, ADD of an autonumber or a default, CREATE/DROP/ALTER DATABASE,
' IF EXISTS, SELECT ... INTO another catalog).
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend NotInheritable Class OleDbSqlTranslator

        ''' <summary>
        ''' One lexical piece of a statement: Kind is W (word), I (identifier in [] or ""),
        ''' S (text literal), D (#date#), N (number), P (parameter), Q (ready SQLite text) or
        ''' C (punctuation). Pre holds the white space in front of it.
        ''' </summary>
        Private Class Tok
            Public Kind As Char
            Public Text As String
            Public Pre As String
            Public Sub New(ByVal k As Char, ByVal t As String, Optional ByVal p As String = " ")
                Kind = k : Text = t : Pre = p
            End Sub
            Public Function Up() As String
                Return If(Kind = "W"c, Text.ToUpperInvariant(), "")
            End Function
        End Class

        ''' <summary>VB's CStr, which Jet SQL offers and SQLite lacks.</summary>
        <SqliteFunction(Name:="CStr", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class CStrFunction
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                ' A Null argument gives NULL here, whereas VB's CStr, and so Access, fails on Null
                ' as an invalid use of Null.
                If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
                Return CStr(args(0))
            End Function
        End Class

        ''' <summary>
        ''' Text compared as the Access engine (and SQL Server) compares it: without case and
        ''' without trailing blanks ('bar' = 'BAR '). It takes the place of SQLite's NOCASE, which
        ''' the text columns name.
        ''' </summary>
        <SqliteFunction(Name:="NOCASE", FuncType:=FunctionType.Collation)>
        Private Class NoCaseCollation
            Inherits SqliteFunction
            Public Overrides Function Compare(ByVal param1 As String, ByVal param2 As String) As Integer
                ' Ordering is by code point after lowercasing, so accented letters sort after z
                ' rather than beside their base letter as in the language-aware sort orders of the
                ' Access engine and SQL Server.
                Return String.CompareOrdinal(param1.TrimEnd(" "c).ToLowerInvariant(), param2.TrimEnd(" "c).ToLowerInvariant())
            End Function
        End Class

        Private Shared mvarFunctionsRegistered As Boolean
        Private Shared ReadOnly oDateText As New Regex("^\s*(\d{4}-\d{1,2}-\d{1,2}|\d{1,2}[./-]\d{1,2}[./-]\d{4})([ T]\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?( ?[AaPp][Mm])?)?\s*$")
        Private Shared ReadOnly oTextTypes As String() = {"TEXT", "VARCHAR", "CHAR", "NVARCHAR", "NCHAR", "NTEXT", "MEMO", "STRING", "LONGTEXT"}
        Friend Const IsoFormat As String = "yyyy-MM-dd HH:mm:ss"

        Friend Shared Sub RegisterFunctions()
            If mvarFunctionsRegistered Then Return
            SqliteFunction.RegisterFunction(GetType(CStrFunction))
            SqliteFunction.RegisterFunction(GetType(NoCaseCollation))
            mvarFunctionsRegistered = True
        End Sub

        ''' <summary>
        ''' Turns the command text into SQLite text for oConn, or carries it out here and returns
        ''' Nothing.
        ''' </summary>
        Friend Shared Function Prepare(ByVal oConn As OleDbConnection, ByVal sql As String) As String
            Dim toks As List(Of Tok) = Tokenize(sql)
            Dim catalogs As New List(Of String)
            Normalize(oConn, toks, catalogs)
            Return Dispatch(oConn, toks, catalogs)
        End Function

        Private Shared Function Dispatch(ByVal oConn As OleDbConnection, ByVal toks As List(Of Tok), ByVal catalogs As List(Of String)) As String
            Dim w0 As String = WordAt(toks, 0), w1 As String = WordAt(toks, 1)
            ' Only IF EXISTS is read, and it guards the whole rest of the text: an ELSE part is
            ' never run on its own, and IF NOT EXISTS or BEGIN...END reach SQLite unchanged,
            ' unlike in T-SQL.
            If w0 = "IF" AndAlso w1 = "EXISTS" Then
                ' T-SQL: IF EXISTS(query) statement
                Dim close As Integer = MatchParen(toks, 2)
                Dim test As String = "SELECT EXISTS" & Join(toks, 2, close + 1)
                Dim found As Boolean
                Using oCmd As New SqliteCommand(test, oConn.oSqlite)
                    found = Convert.ToInt64(oCmd.ExecuteScalar()) <> 0
                End Using
                If Not found Then Return Nothing
                Return Dispatch(oConn, toks.GetRange(close + 1, toks.Count - close - 1), catalogs)
            End If
            If w1 = "DATABASE" AndAlso (w0 = "CREATE" OrElse w0 = "DROP" OrElse w0 = "ALTER") Then
                CatalogStatement(oConn, toks)
                Return Nothing
            End If
            Dim current As Boolean = catalogs.RemoveAll(Function(c) String.Equals(c, oConn.Catalog, StringComparison.OrdinalIgnoreCase)) > 0
            catalogs = catalogs.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If catalogs.Count = 0 Then
                ' [current].T reads as T
                toks = StripCatalog(toks, oConn.Catalog)
                Return Statement(oConn.oSqlite, toks)
            End If
            ' The statement works on other catalogs: run it on the first one, the others attached.
            If oConn.ServerFolder Is Nothing Then Throw New SqliteException("no such database: " & catalogs(0))
            If current Then catalogs.Add(oConn.Catalog)
            For Each c As String In catalogs
                If Not IO.File.Exists(oConn.CatalogFile(c)) Then Throw New SqliteException("Database '" & c & "' does not exist. Make sure that the name is entered correctly.")
            Next
            ' This connection takes no part in the caller's transaction, and the statement is run
            ' only for its effect. So a SELECT that names another catalog returns no rows, where
            ' SQL Server would enlist it in the transaction and return them.
            Using oOther As New SqliteConnection("Data Source=" & oConn.CatalogFile(catalogs(0)) & ";Version=3;")
                oOther.Open()
                For Each c As String In catalogs.Skip(1)
                    Using oCmd As New SqliteCommand("ATTACH DATABASE '" & oConn.CatalogFile(c).Replace("'", "''") & "' AS " & QuoteName(c), oOther)
                        oCmd.ExecuteNonQuery()
                    End Using
                Next
                Dim text As String = Statement(oOther, StripCatalog(toks, catalogs(0)))
                If text IsNot Nothing Then
                    Using oCmd As New SqliteCommand(text, oOther)
                        oCmd.ExecuteNonQuery()
                    End Using
                End If
            End Using
            Return Nothing
        End Function

        ''' <summary>Jet and T-SQL forms that differ from SQLite, statement by statement.</summary>
        Private Shared Function Statement(ByVal oSqlite As SqliteConnection, ByVal toks As List(Of Tok)) As String
            Dim w0 As String = WordAt(toks, 0), w1 As String = WordAt(toks, 1)
            If w0 = "CREATE" AndAlso w1 = "TABLE" Then
                Dim open As Integer = toks.FindIndex(Function(t) t.Text = "(")
                Dim close As Integer = MatchParen(toks, open)
                Dim defs As New List(Of String)
                For Each d As List(Of Tok) In SplitCommas(toks, open + 1, close)
                    defs.Add(ColumnDef(d))
                Next
                Return Join(toks, 0, open) & " (" & String.Join(", ", defs) & ")" & Join(toks, close + 1, toks.Count)
            End If
            If w0 = "ALTER" AndAlso w1 = "TABLE" Then Return AlterTable(oSqlite, toks)
            If w0 = "UPDATE" OrElse w0 = "INSERT" Then NumberLiterals(oSqlite, toks)
            If w0 = "DELETE" AndAlso w1 <> "FROM" Then
                ' Jet: DELETE * FROM t, DELETE t.* FROM t, DELETE a, b FROM t
                Dim from As Integer = IndexOfWord(toks, "FROM", 1)
                If from > 1 Then toks.RemoveRange(1, from - 1)
            End If
            If w0 = "SELECT" Then
                Dim into As Integer = IndexOfWord(toks, "INTO", 1)
                If into > 0 Then Return SelectInto(oSqlite, toks, into)
                ' TOP n becomes LIMIT n
                Dim i As Integer = If(WordAt(toks, 1) = "DISTINCT", 2, 1)
                ' LIMIT n yields exactly n rows, while Jet's TOP n also returns rows tied with the
                ' last one under ORDER BY. TOP n PERCENT loses only TOP n and T-SQL's TOP (n)
                ' stays as written, and SQLite rejects both.
                If WordAt(toks, i) = "TOP" AndAlso toks.Count > i + 1 AndAlso toks(i + 1).Kind = "N"c Then
                    Dim n As String = toks(i + 1).Text
                    toks.RemoveRange(i, 2)
                    Return Join(toks, 0, toks.Count) & " LIMIT " & n
                End If
            End If
            Return Join(toks, 0, toks.Count)
        End Function

        Private Shared Function AlterTable(ByVal oSqlite As SqliteConnection, ByVal toks As List(Of Tok)) As String
            ' ALTER TABLE name ADD|ALTER|DROP ...; the name may be schema.name
            Dim i As Integer = 3
            If toks.Count > 4 AndAlso toks(3).Text = "." Then i = 5
            Dim table As String = Join(toks, 2, i)
            Dim action As String = WordAt(toks, i)
            i += 1
            If WordAt(toks, i) = "COLUMN" Then i += 1
            Dim parts As New List(Of String)
            Select Case action
                Case "ADD"
                    If WordAt(toks, i) = "DEFAULT" Then
                        ' T-SQL: ADD DEFAULT value FOR column
                        Dim forAt As Integer = IndexOfWord(toks, "FOR", i)
                        Rebuild(oSqlite, table, toks(forAt + 1), Nothing, " DEFAULT" & Join(toks, i + 1, forAt))
                        Return Nothing
                    End If
                    For Each d As List(Of Tok) In SplitCommas(toks, i, toks.Count)
                        Dim def As String = ColumnDef(d)
                        ' A Yes/No field is never Null: the rows already there read No.
                        If {"YESNO", "LOGICAL", "BIT"}.Contains(WordAt(d, 1)) AndAlso IndexOfWord(d, "DEFAULT", 2) < 0 Then def &= " DEFAULT 0"
                        If def.Contains(" AUTOINCREMENT") Then
                            ' SQLite adds no key column to a table; the table is built anew.
                            Rebuild(oSqlite, table, d(0), def, Nothing)
                        Else
                            parts.Add("ALTER TABLE " & table & " ADD COLUMN " & def)
                        End If
                    Next
                Case "ALTER"
                    Rebuild(oSqlite, table, toks(i), ColumnDef(toks.GetRange(i, toks.Count - i)), Nothing)
                Case "DROP"
                    ' This passes to SQLite as written; SQLite has no DROP CONSTRAINT and fails,
                    ' where Jet and T-SQL remove the constraint.
                    If WordAt(toks, i) = "CONSTRAINT" Then Return Join(toks, 0, toks.Count)
                    For Each d As List(Of Tok) In SplitCommas(toks, i, toks.Count)
                        parts.Add("ALTER TABLE " & table & " DROP COLUMN " & Join(d, 0, d.Count))
                    Next
                Case Else
                    Return Join(toks, 0, toks.Count)
            End Select
            If parts.Count = 0 Then Return Nothing
            Return String.Join("; ", parts)
        End Function

        ''' <summary>
        ''' A text literal that goes into a number column (UPDATE t SET c = '0,7', INSERT INTO t (c)
        ''' VALUES ('0,7')) is read as a number in the current culture, as the Access engine reads it.
        ''' </summary>
        Private Shared Sub NumberLiterals(ByVal oSqlite As SqliteConnection, ByVal toks As List(Of Tok))
            Dim insert As Boolean = WordAt(toks, 0) = "INSERT"
            Dim at As Integer = If(insert, 2, 1)
            If toks.Count <= at + 1 Then Return
            Dim numeric As New List(Of String)
            Using oCmd As New SqliteCommand("SELECT name, type FROM pragma_table_info(?)", oSqlite)
                oCmd.Parameters.Add(New SqliteParameter() With {.Value = Unquote(toks(at))})
                Using oReader As SqliteDataReader = oCmd.ExecuteReader()
                    While oReader.Read()
                        Dim code As TypeCode = Type.GetTypeCode(OleDbDataReader.AccessType(oReader.GetString(1)))
                        If code >= TypeCode.Byte AndAlso code <= TypeCode.Decimal Then numeric.Add(oReader.GetString(0).ToUpperInvariant())
                    End While
                End Using
            End Using
            ' Each pair is a column and the value it gets.
            Dim pairs As New List(Of Tok())
            If Not insert Then
                For k As Integer = 2 To toks.Count - 1
                    If toks(k - 1).Text = "=" Then pairs.Add({toks(k - 2), toks(k)})
                Next
            ElseIf toks(at + 1).Text = "(" Then
                Dim valuesAt As Integer = IndexOfWord(toks, "VALUES", at)
                If valuesAt < 0 Then Return
                Dim names As List(Of List(Of Tok)) = SplitCommas(toks, at + 2, MatchParen(toks, at + 1))
                Dim items As List(Of List(Of Tok)) = SplitCommas(toks, valuesAt + 2, MatchParen(toks, valuesAt + 1))
                For k As Integer = 0 To Math.Min(names.Count, items.Count) - 1
                    If items(k).Count = 1 Then pairs.Add({names(k)(0), items(k)(0)})
                Next
            End If
            For Each pair As Tok() In pairs
                Dim d As Double
                If pair(1).Kind = "S"c AndAlso numeric.Contains(Unquote(pair(0)).ToUpperInvariant()) AndAlso
                   Double.TryParse(TextValue(pair(1).Text), NumberStyles.Float, CultureInfo.CurrentCulture, d) Then
                    pair(1).Kind = "N"c : pair(1).Text = d.ToString("R", CultureInfo.InvariantCulture)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds table anew with one column definition replaced (newDef), added (the column is
        ''' new) or given a default (addDefault), keeping its rows.
        ''' </summary>
        Private Shared Sub Rebuild(ByVal oSqlite As SqliteConnection, ByVal table As String, ByVal column As Tok, ByVal newDef As String, ByVal addDefault As String)
            Dim schema As String = "main", name As String = table.Trim()
            Dim nameToks As List(Of Tok) = Tokenize(table)
            If nameToks.Count = 3 Then schema = Unquote(nameToks(0)) : name = Unquote(nameToks(2)) Else name = Unquote(nameToks(0))
            Dim createSql As String, oldColumns As New List(Of String)
            Using oCmd As New SqliteCommand("SELECT sql FROM " & QuoteName(schema) & ".sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE", oSqlite)
                oCmd.Parameters.Add(New SqliteParameter() With {.Value = name})
                createSql = TryCast(oCmd.ExecuteScalar(), String)
            End Using
            If createSql Is Nothing Then Throw New SqliteException("no such table: " & name)
            Dim toks As List(Of Tok) = Tokenize(createSql)
            Dim open As Integer = toks.FindIndex(Function(t) t.Text = "(")
            Dim close As Integer = MatchParen(toks, open)
            Dim defs As New List(Of String), found As Boolean, lastColumn As Integer = -1
            Dim colName As String = Unquote(column)
            For Each d As List(Of Tok) In SplitCommas(toks, open + 1, close)
                Dim first As String = WordAt(d, 0)
                Dim isConstraint As Boolean = {"CONSTRAINT", "PRIMARY", "UNIQUE", "CHECK", "FOREIGN"}.Contains(first)
                Dim def As String = Join(d, 0, d.Count).Trim()
                If Not isConstraint Then
                    oldColumns.Add(Unquote(d(0)))
                    If String.Equals(Unquote(d(0)), colName, StringComparison.OrdinalIgnoreCase) Then
                        found = True
                        Dim oldDefault As Integer = IndexOfWord(d, "DEFAULT", 1)
                        If oldDefault > 0 Then d.RemoveRange(oldDefault, 2)
                        def = If(newDef, Join(d, 0, d.Count).Trim() & addDefault)
                    End If
                    lastColumn = defs.Count
                End If
                defs.Add(def)
            Next
            If Not found Then
                If newDef Is Nothing Then Throw New SqliteException("no such column: " & colName)
                defs.Insert(lastColumn + 1, newDef)
            End If
            Dim temp As String = QuoteName(schema) & "." & QuoteName(name & "_rebuild")
            Dim full As String = QuoteName(schema) & "." & QuoteName(name)
            Dim kept As String = String.Join(", ", oldColumns.Select(Function(c) QuoteName(c)))
            ' Dropping the old table also drops its indexes and triggers, and the new table is
            ' made without them, whereas Access and SQL Server keep the indexes on the other
            ' columns.
            Dim steps As String() = {
                "CREATE TABLE " & temp & " (" & String.Join(", ", defs) & ")",
                "INSERT INTO " & temp & " (" & kept & ") SELECT " & kept & " FROM " & full,
                "DROP TABLE " & full,
                "ALTER TABLE " & temp & " RENAME TO " & QuoteName(name)}
            For Each s As String In steps
                Using oCmd As New SqliteCommand(s, oSqlite)
                    oCmd.ExecuteNonQuery()
                End Using
            Next
        End Sub

        ''' <summary>
        ''' SELECT ... INTO target FROM ...: a copy of one whole table keeps its column types;
        ''' other forms make the table from the query.
        ''' </summary>
        Private Shared Function SelectInto(ByVal oSqlite As SqliteConnection, ByVal toks As List(Of Tok), ByVal into As Integer) As String
            Dim from As Integer = IndexOfWord(toks, "FROM", into)
            Dim target As String = Join(toks, into + 1, from)
            Dim rest As String = Join(toks, from, toks.Count)
            Dim srcEnd As Integer = from + 2
            If toks.Count > from + 3 AndAlso toks(from + 2).Text = "." Then srcEnd = from + 4
            If into = 2 AndAlso toks(1).Text = "*" AndAlso (srcEnd = toks.Count OrElse WordAt(toks, srcEnd) = "WHERE") Then
                Dim src As List(Of Tok) = toks.GetRange(from + 1, srcEnd - from - 1)
                Dim schema As String = If(src.Count = 3, QuoteName(Unquote(src(0))) & ".", "")
                Dim createSql As String
                Using oCmd As New SqliteCommand("SELECT sql FROM " & schema & "sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE", oSqlite)
                    oCmd.Parameters.Add(New SqliteParameter() With {.Value = Unquote(src(src.Count - 1))})
                    createSql = TryCast(oCmd.ExecuteScalar(), String)
                End Using
                If createSql IsNot Nothing Then
                    Dim createToks As List(Of Tok) = Tokenize(createSql)
                    Dim open As Integer = createToks.FindIndex(Function(t) t.Text = "(")
                    ' The copy keeps the source's keys, autonumbers, defaults and constraints,
                    ' while Access's SELECT INTO gives the new table only each field's type and
                    ' size.
                    Using oCmd As New SqliteCommand("CREATE TABLE " & target & " " & Join(createToks, open, createToks.Count), oSqlite)
                        oCmd.ExecuteNonQuery()
                    End Using
                    Return "INSERT INTO " & target & " SELECT *" & rest
                End If
            End If
            ' SQLite declares each column of CREATE TABLE AS only by affinity (INT, REAL, NUM,
            ' TEXT or none). OleDbDataReader.AccessType reads those back so that a Double field
            ' becomes Single and date, currency and Yes/No fields become text, where Access keeps
            ' each field's type.
            Return "CREATE TABLE " & target & " AS " & Join(toks, 0, into) & rest
        End Function

        ''' <summary>A column definition in SQLite's terms: autonumber as an INTEGER key, text compared without case or trailing blanks.</summary>
        Private Shared Function ColumnDef(ByVal d As List(Of Tok)) As String
            d = New List(Of Tok)(d)
            Dim counter As Boolean = False
            Dim typ As String = WordAt(d, 1)
            If typ = "COUNTER" OrElse typ = "AUTOINCREMENT" Then
                counter = True
                d(1) = New Tok("W"c, "INTEGER")
                If d.Count > 2 AndAlso d(2).Text = "(" Then d.RemoveRange(2, MatchParen(d, 2) - 1)
            End If
            Dim ident As Integer = IndexOfWord(d, "IDENTITY", 1)
            If ident > 0 Then
                ' T-SQL: INT IDENTITY(1,1)
                counter = True
                Dim last As Integer = If(d.Count > ident + 1 AndAlso d(ident + 1).Text = "(", MatchParen(d, ident + 1), ident)
                d.RemoveRange(ident, last - ident + 1)
                d(1) = New Tok("W"c, "INTEGER")
            End If
            If typ = "STRING" Then d(1) = New Tok("W"c, "TEXT")
            Dim text As String = Join(d, 0, d.Count).Trim()
            If counter Then
                Dim key As Integer = IndexOfWord(d, "PRIMARY", 1)
                If key > 0 Then
                    text = Join(d, 0, key + 2).Trim() & " AUTOINCREMENT" & Join(d, key + 2, d.Count)
                Else
                    text &= " PRIMARY KEY AUTOINCREMENT"
                End If
            ElseIf oTextTypes.Contains(typ) AndAlso IndexOfWord(d, "COLLATE", 1) < 0 Then
                ' SQLite ignores declared lengths, so text longer than VARCHAR(n) or TEXT(n) is
                ' stored whole, where Access and SQL Server refuse it as too long for the field.
                text &= " COLLATE NOCASE"
            End If
            Return text
        End Function

        ''' <summary>CREATE, DROP and ALTER DATABASE: a catalog is a file in the server folder.</summary>
        Private Shared Sub CatalogStatement(ByVal oConn As OleDbConnection, ByVal toks As List(Of Tok))
            If oConn.ServerFolder Is Nothing Then Throw New SqliteException("near ""DATABASE"": syntax error")
            If oConn.oTransaction IsNot Nothing Then Throw New SqliteException(WordAt(toks, 0) & " DATABASE statement not allowed within multi-statement transaction.")
            Dim name As String = Unquote(toks(2))
            Dim file As String = oConn.CatalogFile(name)
            Dim verb As String = WordAt(toks, 0)
            If verb = "CREATE" Then
                If IO.File.Exists(file) Then Throw New SqliteException("Database '" & name & "' already exists. Choose a different database name.")
                SqliteConnection.CreateFile(file)
                Return
            End If
            If Not IO.File.Exists(file) Then Throw New SqliteException("Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
            If verb = "DROP" Then
                If String.Equals(name, oConn.Catalog, StringComparison.OrdinalIgnoreCase) Then Throw New SqliteException("Cannot drop database """ & name & """ because it is currently in use.")
                IO.File.Delete(file)
            ElseIf WordAt(toks, 3) = "MODIFY" Then
                ' ALTER DATABASE [old] MODIFY NAME = [new]; SET SINGLE_USER/MULTI_USER changes nothing here
                IO.File.Move(file, oConn.CatalogFile(Unquote(toks(6))))
            End If
        End Sub

        ''' <summary>
        ''' Literals, parameters, booleans and the T-SQL catalog names, in place; catalogs gets
        ''' the names of catalogs written as [catalog].dbo.table.
        ''' </summary>
        Private Shared Sub Normalize(ByVal oConn As OleDbConnection, ByVal toks As List(Of Tok), ByVal catalogs As List(Of String))
            Dim i As Integer = 0
            While i < toks.Count
                Dim t As Tok = toks(i)
                Dim prevDot As Boolean = i > 0 AndAlso toks(i - 1).Text = "."
                Dim nextText As String = If(i + 1 < toks.Count, toks(i + 1).Text, "")
                Select Case t.Kind
                    Case "S"c
                        Dim v As String = TextValue(t.Text)
                        Dim d As DateTime
                        ' Every literal shaped like a date is rewritten, even one bound for a text
                        ' column, which then holds the ISO form instead of the text as Access
                        ' would store it.
                        If oDateText.IsMatch(v) AndAlso DateTime.TryParse(v.Trim(), CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then t.Text = Quote(d.ToString(IsoFormat, CultureInfo.InvariantCulture))
                    Case "D"c
                        Dim d As DateTime
                        ' A time alone, such as #14:30#, gets today's date from DateTime.TryParse,
                        ' whereas Access stores such a time on its zero day.
                        If DateTime.TryParse(t.Text.Trim("#"c), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                            t.Kind = "S"c : t.Text = Quote(d.ToString(IsoFormat, CultureInfo.InvariantCulture))
                        End If
                    Case "P"c
                        t.Text = "?"
                    Case "W"c
                        Dim u As String = t.Up()
                        If Not prevDot AndAlso nextText <> "." AndAlso nextText <> "(" Then
                            ' Access gives True the value -1 and stores -1 for Yes; here True and
                            ' Yes become 1, so comparisons or sums with -1 give other results.
                            If u = "TRUE" OrElse u = "YES" Then t.Kind = "N"c : t.Text = "1"
                            If u = "FALSE" OrElse u = "NO" Then t.Kind = "N"c : t.Text = "0"
                        End If
                        If nextText = "." AndAlso i + 2 < toks.Count Then
                            Dim view As String = CatalogView(oConn, u, toks(i + 2).Up())
                            If view IsNot Nothing Then
                                toks.RemoveRange(i + 1, 2)
                                t.Kind = "Q"c : t.Text = view
                            ElseIf u = "DBO" Then
                                ' [catalog].dbo.table reads as [catalog].table, dbo.table as table
                                toks(i + 2).Pre = If(prevDot, "", t.Pre)
                                toks.RemoveRange(i, 2)
                                If prevDot Then catalogs.Add(Unquote(toks(i - 2)))
                                Continue While
                            End If
                        End If
                End Select
                i += 1
            End While
        End Sub

        ''' <summary>SQL Server's catalog views over the SQLite catalog (sys.*, INFORMATION_SCHEMA.*).</summary>
        Private Shared Function CatalogView(ByVal oConn As OleDbConnection, ByVal owner As String, ByVal view As String) As String
            Select Case owner & "." & view
                Case "SYS.DATABASES"
                    ' SQL Server also lists tempdb, model and msdb; here only master and the .mdb
                    ' files appear, numbered in file order.
                    Dim names As New List(Of String) From {"master"}
                    If oConn.ServerFolder IsNot Nothing Then names.AddRange(Directory.GetFiles(oConn.ServerFolder, "*.mdb").Select(Function(f) Path.GetFileNameWithoutExtension(f)))
                    Return "(" & String.Join(" UNION ALL ", names.Select(Function(n, k) "SELECT " & Quote(n) & " COLLATE NOCASE AS name, " & (k + 1) & " AS database_id")) & ")"
                Case "SYS.OBJECTS"
                    ' Indexes and triggers both get type 'IT', which SQL Server uses for internal
                    ' tables; there, triggers are 'TR' and indexes do not appear in sys.objects at
                    ' all.
                    Return "(SELECT name COLLATE NOCASE AS name, 1 AS schema_id, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'IT' END AS type FROM sqlite_master)"
                Case "SYS.SCHEMAS"
                    Return "(SELECT 1 AS schema_id, 'dbo' AS name)"
                Case "INFORMATION_SCHEMA.TABLES"
                    ' Views are left out, whereas SQL Server lists them here with TABLE_TYPE
                    ' 'VIEW'.
                    Return "(SELECT 'dbo' AS TABLE_SCHEMA, name COLLATE NOCASE AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table')"
                Case "INFORMATION_SCHEMA.COLUMNS"
                    ' DATA_TYPE is the declared type as written, length included (such as
                    ' VARCHAR(50)), where SQL Server gives the bare lower-case name.
                    Return "(SELECT 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, p.type AS DATA_TYPE, " &
                           "CASE WHEN instr(p.type, '(') > 0 THEN CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER) END AS CHARACTER_MAXIMUM_LENGTH FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table')"
            End Select
            Return Nothing
        End Function

        Private Shared Function Tokenize(ByVal sql As String) As List(Of Tok)
            Dim toks As New List(Of Tok)
            Dim i As Integer = 0, n As Integer = sql.Length
            While i < n
                Dim start As Integer = i
                While i < n AndAlso Char.IsWhiteSpace(sql(i))
                    i += 1
                End While
                Dim pre As String = sql.Substring(start, i - start)
                If i >= n Then Exit While
                Dim c As Char = sql(i), j As Integer = i + 1
                Dim kind As Char = "C"c
                If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso sql(j) = "'"c) Then
                    ' 'text' with '' inside, or N'text'
                    If c <> "'"c Then i += 1 : j += 1
                    While j < n AndAlso Not (sql(j) = "'"c AndAlso (j + 1 >= n OrElse sql(j + 1) <> "'"c))
                        j += If(sql(j) = "'"c, 2, 1)
                    End While
                    j = Math.Min(j + 1, n) : kind = "S"c
                ElseIf c = "["c OrElse c = """"c OrElse c = "`"c Then
                    Dim close As Char = If(c = "["c, "]"c, c)
                    While j < n AndAlso Not (sql(j) = close AndAlso (j + 1 >= n OrElse sql(j + 1) <> close))
                        j += If(sql(j) = close, 2, 1)
                    End While
                    j = Math.Min(j + 1, n) : kind = "I"c
                ElseIf c = "#"c Then
                    j = sql.IndexOf("#"c, j) + 1
                    If j = 0 Then j = n
                    kind = "D"c
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                    While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c OrElse ((sql(j) = "E"c OrElse sql(j) = "e"c) AndAlso j + 1 < n AndAlso (Char.IsDigit(sql(j + 1)) OrElse sql(j + 1) = "-"c OrElse sql(j + 1) = "+"c)))
                        j += If(sql(j) = "E"c OrElse sql(j) = "e"c, 2, 1)
                    End While
                    kind = "N"c
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "$"c Then
                    While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "$"c)
                        j += 1
                    End While
                    kind = If(c = "@"c, "P"c, "W"c)
                ElseIf c = "?"c Then
                    kind = "P"c
                ElseIf j < n AndAlso {"<>", "<=", ">=", "!=", "||"}.Contains(sql.Substring(i, 2)) Then
                    j += 1
                End If
                toks.Add(New Tok(kind, sql.Substring(i, j - i), pre))
                i = j
            End While
            ' A trailing ; ends the one statement.
            While toks.Count > 0 AndAlso toks(toks.Count - 1).Text = ";"
                toks.RemoveAt(toks.Count - 1)
            End While
            For Each t As Tok In toks
                If t.Kind = "I"c Then t.Text = QuoteName(Unquote(t))
            Next
            Return toks
        End Function

        Private Shared Function StripCatalog(ByVal toks As List(Of Tok), ByVal catalog As String) As List(Of Tok)
            Dim result As New List(Of Tok)
            For i As Integer = 0 To toks.Count - 1
                If i + 1 < toks.Count AndAlso toks(i + 1).Text = "." AndAlso (toks(i).Kind = "I"c OrElse toks(i).Kind = "W"c) AndAlso catalog IsNot Nothing AndAlso
                   String.Equals(Unquote(toks(i)), catalog, StringComparison.OrdinalIgnoreCase) AndAlso (i = 0 OrElse toks(i - 1).Text <> ".") Then
                    i += 1
                    toks(i + 1).Pre = toks(i - 1).Pre
                    Continue For
                End If
                result.Add(toks(i))
            Next
            Return result
        End Function

        Private Shared Function SplitCommas(ByVal toks As List(Of Tok), ByVal first As Integer, ByVal last As Integer) As List(Of List(Of Tok))
            Dim parts As New List(Of List(Of Tok)), depth As Integer = 0, cur As New List(Of Tok)
            For i As Integer = first To last - 1
                Dim t As Tok = toks(i)
                If t.Text = "(" Then depth += 1
                If t.Text = ")" Then depth -= 1
                If t.Text = "," AndAlso depth = 0 Then
                    parts.Add(cur) : cur = New List(Of Tok)
                Else
                    cur.Add(t)
                End If
            Next
            If cur.Count > 0 Then parts.Add(cur)
            Return parts
        End Function

        Private Shared Function MatchParen(ByVal toks As List(Of Tok), ByVal open As Integer) As Integer
            Dim depth As Integer = 0
            For i As Integer = open To toks.Count - 1
                If toks(i).Text = "(" Then depth += 1
                If toks(i).Text = ")" Then depth -= 1
                If depth = 0 Then Return i
            Next
            Throw New SqliteException("Syntax error: missing ')'.")
        End Function

        Private Shared Function IndexOfWord(ByVal toks As List(Of Tok), ByVal word As String, ByVal start As Integer) As Integer
            Dim depth As Integer = 0
            For i As Integer = start To toks.Count - 1
                If toks(i).Text = "(" Then depth += 1
                If toks(i).Text = ")" Then depth -= 1
                If depth = 0 AndAlso toks(i).Up() = word Then Return i
            Next
            Return -1
        End Function

        Private Shared Function WordAt(ByVal toks As List(Of Tok), ByVal i As Integer) As String
            Return If(i >= 0 AndAlso i < toks.Count, toks(i).Up(), "")
        End Function

        Private Shared Function Join(ByVal toks As List(Of Tok), ByVal first As Integer, ByVal last As Integer) As String
            Dim sb As New Text.StringBuilder()
            For i As Integer = first To last - 1
                sb.Append(If(i = first AndAlso toks(i).Pre = "", " ", toks(i).Pre)).Append(toks(i).Text)
            Next
            Return sb.ToString()
        End Function

        Private Shared Function Unquote(ByVal t As Tok) As String
            If t.Kind <> "I"c Then Return t.Text
            Dim close As String = If(t.Text(0) = "["c, "]", t.Text(0))
            Return t.Text.Substring(1, Math.Max(t.Text.Length - 2, 0)).Replace(close & close, close)
        End Function

        Private Shared Function TextValue(ByVal literal As String) As String
            Return literal.Substring(1, Math.Max(literal.Length - 2, 0)).Replace("''", "'")
        End Function

        Friend Shared Function QuoteName(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Private Shared Function Quote(ByVal value As String) As String
            Return "'" & value.Replace("'", "''") & "'"
        End Function

    End Class

End Namespace
