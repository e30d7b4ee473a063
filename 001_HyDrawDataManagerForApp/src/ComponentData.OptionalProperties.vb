Imports HyDrawSystem.Utilities
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text
Imports System.Security
Partial Public Class ComponentData : Implements IDisposable



    ''' <summary>
    ''' Adds one column per optional property of the component type to compDataTable and fills it
    ''' for each model. Accessories keep optional columns even when every value is empty.
    ''' </summary>
    Private Sub PopulateOptionalProperties(ByRef compDataTable As DataTable, ByVal compTypeId As Integer, Optional ByVal IsAccessory As Boolean = False)
        ' Type 0 leaves the table untouched.
        If compTypeId = 0 Then
            Exit Sub
        End If
        ' Only a table with rows is extended. Nothing is added for an empty model list.
        If Not compDataTable Is Nothing And compDataTable.Rows.Count > 0 Then

            ' Maps each joined table name, or its alias when one is handed back, to the internal
            ' name of the first property that used it. Later properties of the same table leave
            ' the entry as it was.
            Dim TableDic As New Dictionary(Of String, String)
            Dim keys(1) As DataColumn
            ' ModelCodeID must already be Int32 here, because ADO.NET refuses to change the type
            ' of a column that holds rows. Setting the key also fails if two rows share a model
            ' code.
            Dim key1 = compDataTable.Columns("ModelCodeID")
            key1.ColumnName = "ModelCodeID"
            key1.DataType = System.Type.GetType("System.Int32")
            keys(0) = key1
            compDataTable.PrimaryKey = keys

            Dim oModelProTable As New DataTable
            ' The result holds one row per property of the component type. Its MandatoryItem,
            ' InternalName, LinkedTableName, TableName, InternalFieldName and UseMasterList
            ' columns drive every query built below. The same table is searched again by name when
            ' empty columns are pruned after the loop.
            oModelProTable = GetComponentModelProperties(compTypeId)
            Dim s As String
            ' Restricts each batch query to the models already in the table. Example: model codes
            ' 4, 9 and 12 give " and Components.ModelCodeID IN(4,9,12)". Column 0 is taken as the
            ' model code ID.
            s = " and Components.ModelCodeID IN("
            If compDataTable.Rows.Count > 0 Then
                For i As Integer = 0 To compDataTable.Rows.Count - 1
                    If i = 0 Then
                        ' The & operator turns the cell into text, so a model code of 4 adds a
                        ' bare 4 with no quotes. That suits a numeric column inside the IN list.
                        s = s & compDataTable.Rows(i)(0)
                    Else
                        s = s & "," & compDataTable.Rows(i)(0)
                    End If
                Next
                ' Closing the list here lets the same filter text be appended unchanged to the end
                ' of every batch query.
                s = s & ")"
            End If
            If compDataTable.Rows.Count > 0 Then
                Dim strTotalSQL As String = ""
                Dim strSelect As String = "Select Components.ModelCodeID "
                Dim strFrom As String = " FROM "
                ' Only models of this component type are read. The IN list in s narrows that
                ' further to the models already in the table.
                Dim strWhere As String = "where  ComponentTypeID = " & compTypeId
                ' Starts as the bare table name. The first optional property replaces it with a
                ' parenthesised join, and each later property wraps whatever chain exists so far.
                Dim strMainTable As String = "Components "
                ' Set to False by the first optional property and never set back, so only one
                ' property in the whole call builds the chain from scratch. Every later batch
                ' wraps the bare name it was reset to.
                Dim bCheckFirstTime As Boolean = True

                ' Shared by every batch, so whatever CheckInMasterTableName records about a table
                ' carries from one query to the next.
                Dim dictTableCheck As New Dictionary(Of String, Integer)
                ' Stays Nothing until the first batch query returns. With no property rows at all
                ' the loop never runs, it stays Nothing, and the check after the loop skips the
                ' copy step.
                Dim oPropertyValueTable As DataTable = Nothing

                ' Batch size. All the index arithmetic below uses this value, so changing it
                ' changes both the number of queries and the row range each pass covers.
                Dim nItemsinSQLStatement As Integer = 15
                Dim nNumberofSQLStatement As Integer = 0
                ' Counts every property row, mandatory ones included, because batches are cut by
                ' row position and not by the number of columns they end up selecting.
                Dim nNumberOfPropertiesLeft As Integer = oModelProTable.Rows.Count
                ' Index of the first property row of the current batch, taking the values 0, 15,
                ' 30 and so on.
                Dim nStartingRowNumberstoProcess As Integer = 0
                ' Properties are queried 15 at a time to keep each join chain short. Example: 37
                ' properties give Ceiling(37 / 15) = 3 queries, covering 15, 15 and 7 rows.
                nNumberofSQLStatement = CInt(Math.Ceiling(oModelProTable.Rows.Count / nItemsinSQLStatement))
                ' Example: 15 properties give one pass. 16 properties give two passes, and the
                ' second one takes a single row.
                For nLoopforSQLStatement As Integer = 0 To nNumberofSQLStatement - 1
                    ' Each pass rebuilds its select list and type filter from scratch, so no
                    ' column is selected twice and each query stands on its own.
                    strSelect = "Select Components.ModelCodeID "
                    strFrom = " FROM "
                    strWhere = "where  ComponentTypeID = " & compTypeId
                    ' Full batches take exactly 15 rows. The last batch takes whatever remains.
                    If nNumberOfPropertiesLeft >= nItemsinSQLStatement Then
                        ' Example: on the second pass nStartingRowNumberstoProcess is 15, so j
                        ' runs from 15 to 29.
                        For j As Integer = nStartingRowNumberstoProcess To nStartingRowNumberstoProcess + nItemsinSQLStatement - 1
                            ' Mandatory rows are skipped but still use a slot, so a batch can
                            ' select fewer than 15 property columns.
                            If oModelProTable.Rows(j)("MandatoryItem") = False Then
                                ' InternalName names the result column. The other three fields
                                ' name the linked table, the lookup table and the lookup field.
                                Dim sInternalName As String = oModelProTable.Rows(j)("InternalName").ToString
                                Dim linkedTable As String = oModelProTable.Rows(j)("LinkedTableName").ToString
                                Dim sActualTableName As String = oModelProTable.Rows(j)("TableName").ToString
                                ' InternalFieldName is used twice: once as the selected lookup
                                ' field, and once, with ID appended, as the join column on both
                                ' sides of the lookup join.
                                Dim propertyfield As String = oModelProTable.Rows(j)("InternalFieldName").ToString
                                Dim sMasterTable As String = ""
                                ' sMasterTable is reset to empty for each property, so an alias
                                ' handed back for one property never carries into the next.
                                Me.CheckInMasterTableName(sActualTableName, sMasterTable, dictTableCheck)
                                ' When CheckInMasterTableName hands back an alias in sMasterTable,
                                ' the lookup table is joined and selected under that alias instead
                                ' of its own name.
                                If sMasterTable.Trim = "" Then
                                    ' The ContainsKey test keeps Dictionary.Add from throwing when
                                    ' two properties name the same table.
                                    If Not TableDic.ContainsKey(sActualTableName) Then
                                        TableDic.Add(sActualTableName, sInternalName)
                                    End If
                                Else
                                    ' Aliased tables are recorded under the alias, so two aliases
                                    ' of one table get separate entries.
                                    If Not TableDic.ContainsKey(sMasterTable) Then
                                        TableDic.Add(sMasterTable, sInternalName)
                                    End If
                                End If
                                ' Master-list values come from the lookup table's field, aliased
                                ' to the internal name. Other values are read straight from the
                                ' linked table's column of that name. Either way the result column
                                ' is named after InternalName, which the pruning and copy steps
                                ' look up.
                                If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                    If sMasterTable.Trim <> "" Then
                                        ' Example: alias M, field Color and internal name
                                        ' BodyColor append ", M.Color as BodyColor".
                                        strSelect &= ", " & sMasterTable & "." & propertyfield & " as " & sInternalName
                                    Else
                                        ' Without an alias the lookup table is named directly.
                                        ' That name must match the table joined below, or the
                                        ' column cannot be resolved.
                                        strSelect &= ", " & sActualTableName & "." & propertyfield & " as " & sInternalName
                                    End If

                                Else
                                    ' The brackets let the internal name be used as a column name
                                    ' even when it holds spaces or reserved words.
                                    strSelect &= ", " & linkedTable & ".[" & sInternalName & "]"
                                End If

                                If bCheckFirstTime Then
                                    ' The first optional property joins its linked table onto
                                    ' Components. With a master list, its lookup table is then
                                    ' joined through the <field>ID column. LEFT JOINs keep models
                                    ' that have no value.
                                    strMainTable = "(Components LEFT JOIN " & linkedTable & " ON Components.ModelCodeID =" & linkedTable & ".ModelCodeID)"
                                    ' Cleared once the first join exists. From then on every
                                    ' property, in this batch or a later one, takes the wrapping
                                    ' branch.
                                    bCheckFirstTime = False
                                    ' Only master-list properties add the second join. A plain
                                    ' property stops after joining its linked table.
                                    If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                        If sMasterTable.Trim <> "" Then
                                            ' Example: linked table L, lookup table T with alias M
                                            ' and field F give "((Components LEFT JOIN L ON
                                            ' Components.ModelCodeID =L.ModelCodeID) LEFT JOIN T
                                            ' as M ON L.FID = M.FID)".
                                            strMainTable = "(" & strMainTable & " LEFT JOIN " & sActualTableName & " as " & sMasterTable & " ON " & linkedTable & "." & propertyfield & "ID = " & sMasterTable & "." & propertyfield & "ID)"
                                        Else
                                            ' The lookup row is matched on the <field>ID column,
                                            ' so both the linked table and the lookup table must
                                            ' carry a column of that name.
                                            strMainTable = "(" & strMainTable & " LEFT JOIN " & sActualTableName & " ON " & linkedTable & "." & propertyfield & "ID = " & sActualTableName & "." & propertyfield & "ID)"
                                        End If
                                    End If
                                Else
                                    If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                        ' Each later property wraps the whole join so far in
                                        ' parentheses before adding its own joins, so the chain
                                        ' nests from left to right.
                                        strMainTable = "((" & strMainTable & " LEFT JOIN " & linkedTable & "  ON Components.ModelCodeID =  " & linkedTable & ".ModelCodeID"
                                        If sMasterTable.Trim <> "" Then
                                            strMainTable = strMainTable & ") LEFT JOIN " & sActualTableName & " as " & sMasterTable & " ON " & linkedTable & "." & propertyfield & "ID = " & sMasterTable & "." & propertyfield & "ID)"
                                        Else
                                            strMainTable = strMainTable & ") LEFT JOIN " & sActualTableName & " ON " & linkedTable & "." & propertyfield & "ID = " & sActualTableName & "." & propertyfield & "ID)"
                                        End If
                                    Else
                                        ' A property without a master list adds only its linked
                                        ' table, with one pair of parentheses around the chain so
                                        ' far.
                                        strMainTable = "(" & strMainTable & " LEFT JOIN " & linkedTable & " ON Components.ModelCodeID = " & linkedTable & ".ModelCodeID)"
                                    End If
                                End If
                            End If

                        Next
                        ' Example query: "Select Components.ModelCodeID , L.[P] FROM (Components
                        ' LEFT JOIN L ON Components.ModelCodeID =L.ModelCodeID) where
                        ' ComponentTypeID = 5 and Components.ModelCodeID IN(4,9)".
                        strTotalSQL &= strSelect & strFrom & strMainTable & " " & strWhere
                        ' The model filter is appended after the type filter, which is why its
                        ' text begins with " and".
                        strTotalSQL &= s

                        ' The result has ModelCodeID first, then one column per selected property.
                        ' Each column is named by InternalName, in both the aliased and the
                        ' bracketed forms.
                        Dim datTable As DataTable = Me.FillUsingAdapterAndReturnDataTable(strTotalSQL, "ComponentData")
                        Dim LoopkeyList(1) As DataColumn
                        ' The key lets Merge match rows by model code instead of appending them.
                        LoopkeyList(0) = datTable.Columns("ModelCodeID")
                        datTable.PrimaryKey = LoopkeyList
                        ' The first batch's table becomes the accumulator itself. Its key is
                        ' already set, and Merge needs a key on the target as well as on the
                        ' source to match rows.
                        If oPropertyValueTable Is Nothing Then
                            oPropertyValueTable = datTable
                        Else
                            ' Both tables are keyed on ModelCodeID, so Merge lays this batch's
                            ' columns onto the rows already loaded for the same models and adds
                            ' the new columns. The result is one wide row per model.
                            oPropertyValueTable.Merge(datTable, False)
                        End If
                        ' strTotalSQL is built with &=, so it must be emptied here or the next
                        ' batch would append its query to this one.
                        strTotalSQL = String.Empty
                        strSelect = String.Empty
                        strFrom = String.Empty
                        strWhere = String.Empty
                        ' Later batches start from the bare table name. bCheckFirstTime stays
                        ' False, so their first join wraps it, giving "(Components  LEFT JOIN L ON
                        ' ...)".
                        strMainTable = "Components "
                    Else
                        ' Example: with 37 properties the third pass sees 7 left and starts at row
                        ' 30.
                        If nNumberOfPropertiesLeft > 0 Then
                            ' Runs only over the remaining rows, so the index never goes past the
                            ' last property row. Example: rows 30 to 36 for 37 properties.
                            For j As Integer = nStartingRowNumberstoProcess To nStartingRowNumberstoProcess + nNumberOfPropertiesLeft - 1
                                ' Same per-property steps as a full batch: skip mandatory rows,
                                ' pick the column source, then extend the join chain.
                                If oModelProTable.Rows(j)("MandatoryItem") = False Then
                                    Dim sInternalName As String = oModelProTable.Rows(j)("InternalName").ToString
                                    Dim linkedTable As String = oModelProTable.Rows(j)("LinkedTableName").ToString
                                    Dim sActualTableName As String = oModelProTable.Rows(j)("TableName").ToString
                                    Dim propertyfield As String = oModelProTable.Rows(j)("InternalFieldName").ToString
                                    Dim sMasterTable As String = ""
                                    Me.CheckInMasterTableName(sActualTableName, sMasterTable, dictTableCheck)
                                    If sMasterTable.Trim = "" Then
                                        If Not TableDic.ContainsKey(sActualTableName) Then
                                            TableDic.Add(sActualTableName, sInternalName)
                                        End If
                                    Else
                                        If Not TableDic.ContainsKey(sMasterTable) Then
                                            TableDic.Add(sMasterTable, sInternalName)
                                        End If
                                    End If

                                    If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                        If sMasterTable.Trim <> "" Then
                                            strSelect &= ", " & sMasterTable & "." & propertyfield & " as " & sInternalName
                                        Else
                                            strSelect &= ", " & sActualTableName & "." & propertyfield & " as " & sInternalName
                                        End If

                                    Else
                                        strSelect &= ", " & linkedTable & ".[" & sInternalName & "]"
                                    End If

                                    If bCheckFirstTime Then
                                        strMainTable = "(Components LEFT JOIN " & linkedTable & " ON Components.ModelCodeID =" & linkedTable & ".ModelCodeID)"
                                        bCheckFirstTime = False
                                        If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                            If sMasterTable.Trim <> "" Then
                                                strMainTable = "(" & strMainTable & " LEFT JOIN " & sActualTableName & " as " & sMasterTable & " ON " & linkedTable & "." & propertyfield & "ID = " & sMasterTable & "." & propertyfield & "ID)"
                                            Else
                                                strMainTable = "(" & strMainTable & " LEFT JOIN " & sActualTableName & " ON " & linkedTable & "." & propertyfield & "ID = " & sActualTableName & "." & propertyfield & "ID)"
                                            End If
                                        End If
                                    Else
                                        If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                            strMainTable = "((" & strMainTable & " LEFT JOIN " & linkedTable & "  ON Components.ModelCodeID =  " & linkedTable & ".ModelCodeID"
                                            If sMasterTable.Trim <> "" Then
                                                strMainTable = strMainTable & ") LEFT JOIN " & sActualTableName & " as " & sMasterTable & " ON " & linkedTable & "." & propertyfield & "ID = " & sMasterTable & "." & propertyfield & "ID)"
                                            Else
                                                strMainTable = strMainTable & ") LEFT JOIN " & sActualTableName & " ON " & linkedTable & "." & propertyfield & "ID = " & sActualTableName & "." & propertyfield & "ID)"
                                            End If
                                        Else
                                            strMainTable = "(" & strMainTable & " LEFT JOIN " & linkedTable & " ON Components.ModelCodeID = " & linkedTable & ".ModelCodeID)"
                                        End If
                                    End If
                                End If

                            Next
                            ' The remainder batch is assembled and merged exactly like a full
                            ' batch.
                            strTotalSQL &= strSelect & strFrom & strMainTable & " " & strWhere
                            strTotalSQL &= s

                            ' Fills and keys the remainder result the same way, so Merge matches
                            ' it by model code onto the rows from earlier batches.
                            Dim datTable As DataTable = Me.FillUsingAdapterAndReturnDataTable(strTotalSQL, "ComponentData")
                            Dim LoopkeyList(1) As DataColumn
                            LoopkeyList(0) = datTable.Columns("ModelCodeID")
                            datTable.PrimaryKey = LoopkeyList
                            If oPropertyValueTable Is Nothing Then
                                ' With fewer than 15 properties this is the only batch, and its
                                ' table becomes the accumulator.
                                oPropertyValueTable = datTable
                            Else
                                oPropertyValueTable.Merge(datTable, False)
                            End If
                            strTotalSQL = String.Empty
                            strSelect = String.Empty
                            strFrom = String.Empty
                            strWhere = String.Empty
                            ' This is the last batch, so nothing reuses the cleared join text.
                            strMainTable = String.Empty
                        End If
                    End If
                    ' Advances by a full batch even after the remainder. The loop count from
                    ' Ceiling stops the loop first, so a negative remainder is never used.
                    nStartingRowNumberstoProcess = nStartingRowNumberstoProcess + nItemsinSQLStatement
                    ' Example: 37 properties leave 22, then 7, then -8. The last value is never
                    ' read, because the loop has ended by then.
                    nNumberOfPropertiesLeft = nNumberOfPropertiesLeft - nItemsinSQLStatement
                Next
                ' When no property rows were loaded, the model table is left without optional
                ' columns.
                If oPropertyValueTable IsNot Nothing AndAlso oPropertyValueTable.Rows.Count > 0 Then
                    ' Accessories skip the pruning, so a column whose values are all empty still
                    ' reaches compDataTable.
                    If Not IsAccessory Then
                        ' Runs backwards because RemoveAt shifts every later column down by one.
                        For j As Integer = oPropertyValueTable.Columns.Count - 1 To 0 Step -1
                            ' ModelCodeID matches no InternalName, so it finds no property row and
                            ' is always kept.
                            Dim sColumnName As String = oPropertyValueTable.Columns.Item(j).ColumnName
                            Dim sRow1() As DataRow = oModelProTable.Select("InternalName='" & sColumnName & "'")
                            If sRow1.Length > 0 Then
                                If sRow1(0).Item("MandatoryItem") = False Then
                                    Dim bAllEmpty As Boolean = True
                                    ' The scan stops at the first non-empty value, so a single
                                    ' value anywhere in the column keeps the whole column.
                                    For k As Integer = 0 To oPropertyValueTable.Rows.Count - 1
                                        ' DBNull.ToString returns an empty string, so a column
                                        ' holding only nulls counts as empty and is dropped.
                                        If oPropertyValueTable.Rows(k).Item(j).ToString <> "" Then
                                            bAllEmpty = False
                                            Exit For
                                        End If
                                    Next
                                    If bAllEmpty Then
                                        ' Removing column j leaves every lower index where it was,
                                        ' which is why the backward loop still reaches every
                                        ' column.
                                        oPropertyValueTable.Columns.RemoveAt(j)
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' Values are copied back by model code, so the order of rows in the merged
                    ' table does not matter.
                    For j As Integer = 0 To compDataTable.Rows.Count - 1

                        ' Reads column 0 as the model code, the same assumption the IN list makes.
                        Dim nModelcodeID As Integer = CInt(compDataTable.Rows(j)(0).ToString)
                        ' A model with no row in the merged result keeps its optional cells unset.
                        Dim drSelectedColumn() As DataRow = oPropertyValueTable.Select("ModelCodeID=" & nModelcodeID)

                        If drSelectedColumn.Length > 0 Then
                            ' ModelCodeID is the merged table's primary key, so at most one row
                            ' can match.
                            Dim drSelectedRow = drSelectedColumn(0)
                            ' Starts at 1 because column 0 of the merged table is ModelCodeID, the
                            ' first column of every batch query.
                            For k As Integer = 1 To drSelectedRow.ItemArray.Length - 1
                                ' The ItemArray has one entry per column of the merged table, so
                                ' the same index k both names and reads a column.
                                Dim sColumnName As String = oPropertyValueTable.Columns.Item(k).ColumnName
                                ' A column is created once, by the first model that has a value
                                ' row. It is typed Double for Double data and String otherwise, so
                                ' Boolean data can hold the localized Yes/No text.
                                If Not compDataTable.Columns.Contains(sColumnName) Then
                                    ' Comparing Type objects with Is works because the runtime
                                    ' keeps a single Type instance for each type.
                                    If oPropertyValueTable.Columns.Item(k).DataType Is System.Type.GetType("System.Double") Then
                                        compDataTable.Columns.Add(sColumnName, System.Type.GetType("System.Double"))
                                    Else
                                        ' Every type other than Double, Boolean included, becomes
                                        ' a String column.
                                        compDataTable.Columns.Add(sColumnName, System.Type.GetType("System.String"))
                                    End If

                                End If
                                ' Non-boolean values, nulls included, are copied as they stand.
                                If oPropertyValueTable.Columns.Item(k).DataType IsNot System.Type.GetType("System.Boolean") Then

                                    ' Nulls are copied as DBNull, which both Double and String
                                    ' columns accept.
                                    compDataTable.Rows(j)(sColumnName) = drSelectedRow.ItemArray(k)
                                Else

                                    ' A DBNull value is not Nothing, so it passes this test and is
                                    ' caught by the empty-text check below.
                                    If Not drSelectedRow.ItemArray(k) Is Nothing Then
                                        ' A null boolean leaves the cell empty. True and False
                                        ' become the localized "Yes" and "No".
                                        If drSelectedRow.ItemArray(k).ToString <> "" Then
                                            ' CBool parses the text "True" or "False" that
                                            ' Boolean.ToString produces.
                                            If CBool(drSelectedRow.ItemArray(k).ToString) Then
                                                ' The Yes and No texts come from the resource
                                                ' manager, so the column holds localized strings and
                                                ' not booleans.
                                                compDataTable.Rows(j)(sColumnName) = oResManager.GetString("Yes")
                                            Else
                                                compDataTable.Rows(j)(sColumnName) = oResManager.GetString("No")
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Check existing insearchCritica or not
    ''' </summary>
    ''' <param name="SearchCriteria"></param>
    ''' <param name="InternalName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ExistinSearchCriteria(ByVal SearchCriteria() As String, InternalName As String) As Boolean
        ' Names compare case-insensitively. A Nothing entry reached before a match returns True,
        ' so it acts as a match-all. An empty array matches nothing.
        For i As Integer = 0 To SearchCriteria.Length - 1

            If Not SearchCriteria(i) Is Nothing Then
                If SearchCriteria(i).ToString.ToUpper = InternalName.ToString.ToUpper Then
                    Return True
                End If
            Else
                ' Example: for {Nothing, "A"} the first entry already returns True, whatever name
                ' is passed.
                Return True
            End If
        Next
        ' Reached only when no entry matched and none was Nothing, which includes an empty array.
        Return False
    End Function
    ''' <summary>
    ''' Same as the overload above, except that only properties named in SearchCriteria are joined
    ''' and empty optional columns are always dropped.
    ''' </summary>
    Private Sub PopulateOptionalProperties(ByRef compDataTable As DataTable, ByVal compTypeId As Integer, ByVal SearchCriteria() As String)
        ' Shares the first overload's guard, key setup and IN-list building. Only the per-property
        ' filter and the pruning rule differ.
        If compTypeId = 0 Then
            Exit Sub
        End If
        If Not compDataTable Is Nothing And compDataTable.Rows.Count > 0 Then

            Dim TableDic As New Dictionary(Of String, String)
            Dim keys(1) As DataColumn
            Dim key1 = compDataTable.Columns("ModelCodeID")
            key1.ColumnName = "ModelCodeID"
            key1.DataType = System.Type.GetType("System.Int32")
            keys(0) = key1
            compDataTable.PrimaryKey = keys

            Dim oModelProTable As New DataTable
            ' The property list is loaded in full. Filtering by SearchCriteria happens per row
            ' inside the batches, not here.
            oModelProTable = GetComponentModelProperties(compTypeId)
            Dim s As String
            s = " and Components.ModelCodeID IN("
            If compDataTable.Rows.Count > 0 Then
                For i As Integer = 0 To compDataTable.Rows.Count - 1
                    If i = 0 Then
                        s = s & compDataTable.Rows(i)(0)
                    Else
                        s = s & "," & compDataTable.Rows(i)(0)
                    End If
                Next
                s = s & ")"
            End If
            If compDataTable.Rows.Count > 0 Then
                Dim strTotalSQL As String = ""
                Dim strSelect As String = "Select Components.ModelCodeID "
                Dim strFrom As String = " FROM "
                Dim strWhere As String = "where  ComponentTypeID = " & compTypeId
                Dim strMainTable As String = "Components "
                Dim bCheckFirstTime As Boolean = True

                Dim dictTableCheck As New Dictionary(Of String, Integer)
                Dim oPropertyValueTable As DataTable = Nothing

                Dim nItemsinSQLStatement As Integer = 15
                Dim nNumberofSQLStatement As Integer = 0
                Dim nNumberOfPropertiesLeft As Integer = oModelProTable.Rows.Count
                Dim nStartingRowNumberstoProcess As Integer = 0
                ' The query count comes from all property rows, so a search that selects only a
                ' few properties still issues one query per 15 rows.
                nNumberofSQLStatement = CInt(Math.Ceiling(oModelProTable.Rows.Count / nItemsinSQLStatement))
                For nLoopforSQLStatement As Integer = 0 To nNumberofSQLStatement - 1
                    strSelect = "Select Components.ModelCodeID "
                    strFrom = " FROM "
                    strWhere = "where  ComponentTypeID = " & compTypeId
                    If nNumberOfPropertiesLeft >= nItemsinSQLStatement Then
                        For j As Integer = nStartingRowNumberstoProcess To nStartingRowNumberstoProcess + nItemsinSQLStatement - 1
                            ' Mandatory rows are dropped before the search filter is even
                            ' consulted.
                            If oModelProTable.Rows(j)("MandatoryItem") = False Then


                                ' The internal name is read first because it is both the filter
                                ' key and the name of the result column.
                                Dim sInternalName As String = oModelProTable.Rows(j)("InternalName").ToString
                                ' Properties outside the search criteria still take a slot in the
                                ' batch of 15.
                                If ExistinSearchCriteria(SearchCriteria, sInternalName) Then
                                    Dim linkedTable As String = oModelProTable.Rows(j)("LinkedTableName").ToString
                                    Dim sActualTableName As String = oModelProTable.Rows(j)("TableName").ToString
                                    Dim propertyfield As String = oModelProTable.Rows(j)("InternalFieldName").ToString
                                    Dim sMasterTable As String = ""
                                    Me.CheckInMasterTableName(sActualTableName, sMasterTable, dictTableCheck)
                                    If sMasterTable.Trim = "" Then
                                        If Not TableDic.ContainsKey(sActualTableName) Then
                                            TableDic.Add(sActualTableName, sInternalName)
                                        End If
                                    Else
                                        If Not TableDic.ContainsKey(sMasterTable) Then
                                            TableDic.Add(sMasterTable, sInternalName)
                                        End If
                                    End If
                                    If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                        If sMasterTable.Trim <> "" Then
                                            strSelect &= ", " & sMasterTable & "." & propertyfield & " as " & sInternalName
                                        Else
                                            strSelect &= ", " & sActualTableName & "." & propertyfield & " as " & sInternalName
                                        End If

                                    Else
                                        strSelect &= ", " & linkedTable & ".[" & sInternalName & "]"
                                    End If

                                    ' bCheckFirstTime flips only for properties that pass the
                                    ' filter, so the first selected property, not the first
                                    ' optional one, starts the join chain.
                                    If bCheckFirstTime Then
                                        strMainTable = "(Components LEFT JOIN " & linkedTable & " ON Components.ModelCodeID =" & linkedTable & ".ModelCodeID)"
                                        bCheckFirstTime = False
                                        If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                            If sMasterTable.Trim <> "" Then
                                                strMainTable = "(" & strMainTable & " LEFT JOIN " & sActualTableName & " as " & sMasterTable & " ON " & linkedTable & "." & propertyfield & "ID = " & sMasterTable & "." & propertyfield & "ID)"
                                            Else
                                                strMainTable = "(" & strMainTable & " LEFT JOIN " & sActualTableName & " ON " & linkedTable & "." & propertyfield & "ID = " & sActualTableName & "." & propertyfield & "ID)"
                                            End If
                                        End If
                                    Else
                                        If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                            strMainTable = "((" & strMainTable & " LEFT JOIN " & linkedTable & "  ON Components.ModelCodeID =  " & linkedTable & ".ModelCodeID"
                                            If sMasterTable.Trim <> "" Then
                                                strMainTable = strMainTable & ") LEFT JOIN " & sActualTableName & " as " & sMasterTable & " ON " & linkedTable & "." & propertyfield & "ID = " & sMasterTable & "." & propertyfield & "ID)"
                                            Else
                                                strMainTable = strMainTable & ") LEFT JOIN " & sActualTableName & " ON " & linkedTable & "." & propertyfield & "ID = " & sActualTableName & "." & propertyfield & "ID)"
                                            End If
                                        Else
                                            strMainTable = "(" & strMainTable & " LEFT JOIN " & linkedTable & " ON Components.ModelCodeID = " & linkedTable & ".ModelCodeID)"
                                        End If
                                    End If
                                End If
                            End If

                        Next
                        ' When no property in the batch passes the filter, the query reads only
                        ' Components.ModelCodeID, and merging it adds no columns.
                        strTotalSQL &= strSelect & strFrom & strMainTable & " " & strWhere
                        strTotalSQL &= s

                        Dim datTable As DataTable = Me.FillUsingAdapterAndReturnDataTable(strTotalSQL, "ComponentData")
                        Dim LoopkeyList(1) As DataColumn
                        LoopkeyList(0) = datTable.Columns("ModelCodeID")
                        datTable.PrimaryKey = LoopkeyList
                        If oPropertyValueTable Is Nothing Then
                            oPropertyValueTable = datTable
                        Else
                            oPropertyValueTable.Merge(datTable, False)
                        End If
                        strTotalSQL = String.Empty
                        strSelect = String.Empty
                        strFrom = String.Empty
                        strWhere = String.Empty
                        ' The bare table name starts the next batch's join chain, as in the first
                        ' overload.
                        strMainTable = "Components "
                    Else
                        If nNumberOfPropertiesLeft > 0 Then
                            ' Example: with 20 properties the second pass covers rows 15 to 19.
                            For j As Integer = nStartingRowNumberstoProcess To nStartingRowNumberstoProcess + nNumberOfPropertiesLeft - 1
                                If oModelProTable.Rows(j)("MandatoryItem") = False Then
                                    Dim sInternalName As String = oModelProTable.Rows(j)("InternalName").ToString
                                    ' The remainder batch applies the same search-criteria filter.
                                    If ExistinSearchCriteria(SearchCriteria, sInternalName) Then
                                        Dim linkedTable As String = oModelProTable.Rows(j)("LinkedTableName").ToString
                                        Dim sActualTableName As String = oModelProTable.Rows(j)("TableName").ToString
                                        Dim propertyfield As String = oModelProTable.Rows(j)("InternalFieldName").ToString
                                        Dim sMasterTable As String = ""
                                        Me.CheckInMasterTableName(sActualTableName, sMasterTable, dictTableCheck)
                                        If sMasterTable.Trim = "" Then
                                            If Not TableDic.ContainsKey(sActualTableName) Then
                                                TableDic.Add(sActualTableName, sInternalName)
                                            End If
                                        Else
                                            If Not TableDic.ContainsKey(sMasterTable) Then
                                                TableDic.Add(sMasterTable, sInternalName)
                                            End If
                                        End If

                                        If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                            If sMasterTable.Trim <> "" Then
                                                strSelect &= ", " & sMasterTable & "." & propertyfield & " as " & sInternalName
                                            Else
                                                strSelect &= ", " & sActualTableName & "." & propertyfield & " as " & sInternalName
                                            End If

                                        Else
                                            strSelect &= ", " & linkedTable & ".[" & sInternalName & "]"
                                        End If

                                        ' As in a full batch, a filtered-out row leaves
                                        ' bCheckFirstTime and the join chain untouched.
                                        If bCheckFirstTime Then
                                            strMainTable = "(Components LEFT JOIN " & linkedTable & " ON Components.ModelCodeID =" & linkedTable & ".ModelCodeID)"
                                            bCheckFirstTime = False
                                            If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                                If sMasterTable.Trim <> "" Then
                                                    strMainTable = "(" & strMainTable & " LEFT JOIN " & sActualTableName & " as " & sMasterTable & " ON " & linkedTable & "." & propertyfield & "ID = " & sMasterTable & "." & propertyfield & "ID)"
                                                Else
                                                    strMainTable = "(" & strMainTable & " LEFT JOIN " & sActualTableName & " ON " & linkedTable & "." & propertyfield & "ID = " & sActualTableName & "." & propertyfield & "ID)"
                                                End If
                                            End If
                                        Else
                                            If oModelProTable.Rows(j).Item("UseMasterList") = True Then
                                                strMainTable = "((" & strMainTable & " LEFT JOIN " & linkedTable & "  ON Components.ModelCodeID =  " & linkedTable & ".ModelCodeID"
                                                If sMasterTable.Trim <> "" Then
                                                    strMainTable = strMainTable & ") LEFT JOIN " & sActualTableName & " as " & sMasterTable & " ON " & linkedTable & "." & propertyfield & "ID = " & sMasterTable & "." & propertyfield & "ID)"
                                                Else
                                                    strMainTable = strMainTable & ") LEFT JOIN " & sActualTableName & " ON " & linkedTable & "." & propertyfield & "ID = " & sActualTableName & "." & propertyfield & "ID)"
                                                End If
                                            Else
                                                strMainTable = "(" & strMainTable & " LEFT JOIN " & linkedTable & " ON Components.ModelCodeID = " & linkedTable & ".ModelCodeID)"
                                            End If
                                        End If
                                    End If
                                End If

                            Next
                            strTotalSQL &= strSelect & strFrom & strMainTable & " " & strWhere
                            strTotalSQL &= s

                            Dim datTable As DataTable = Me.FillUsingAdapterAndReturnDataTable(strTotalSQL, "ComponentData")
                            Dim LoopkeyList(1) As DataColumn
                            LoopkeyList(0) = datTable.Columns("ModelCodeID")
                            datTable.PrimaryKey = LoopkeyList
                            If oPropertyValueTable Is Nothing Then
                                oPropertyValueTable = datTable
                            Else
                                oPropertyValueTable.Merge(datTable, False)
                            End If
                            strTotalSQL = String.Empty
                            strSelect = String.Empty
                            strFrom = String.Empty
                            strWhere = String.Empty
                            strMainTable = String.Empty
                        End If
                    End If
                    ' Advances by a full batch whether or not any row in it passed the filter.
                    nStartingRowNumberstoProcess = nStartingRowNumberstoProcess + nItemsinSQLStatement
                    nNumberOfPropertiesLeft = nNumberOfPropertiesLeft - nItemsinSQLStatement
                Next
                ' Unlike the first overload, empty columns are dropped with no accessory
                ' exception.
                If oPropertyValueTable IsNot Nothing AndAlso oPropertyValueTable.Rows.Count > 0 Then
                    ' Goes backwards so that RemoveAt does not shift columns that have not been
                    ' checked yet.
                    For j As Integer = oPropertyValueTable.Columns.Count - 1 To 0 Step -1
                        Dim sColumnName As String = oPropertyValueTable.Columns.Item(j).ColumnName
                        ' The name is looked up among all property rows, including ones the search
                        ' left out.
                        Dim sRow1() As DataRow = oModelProTable.Select("InternalName='" & sColumnName & "'")
                        If sRow1.Length > 0 Then
                            If sRow1(0).Item("MandatoryItem") = False Then
                                Dim bAllEmpty As Boolean = True
                                For k As Integer = 0 To oPropertyValueTable.Rows.Count - 1
                                    If oPropertyValueTable.Rows(k).Item(j).ToString <> "" Then
                                        bAllEmpty = False
                                        Exit For
                                    End If
                                Next
                                If bAllEmpty Then
                                    oPropertyValueTable.Columns.RemoveAt(j)
                                End If
                            End If

                        End If
                    Next
                    ' Only columns that survived pruning are copied. Each one is created on first
                    ' use, so compDataTable gains only selected, non-empty properties.
                    For j As Integer = 0 To compDataTable.Rows.Count - 1

                        Dim nModelcodeID As Integer = CInt(compDataTable.Rows(j)(0).ToString)
                        ' The model code is placed in the filter without quotes because
                        ' ModelCodeID is an Int32 column.
                        Dim drSelectedColumn() As DataRow = oPropertyValueTable.Select("ModelCodeID=" & nModelcodeID)

                        If drSelectedColumn.Length > 0 Then
                            Dim drSelectedRow = drSelectedColumn(0)
                            ' Column 0 is ModelCodeID and is not copied.
                            For k As Integer = 1 To drSelectedRow.ItemArray.Length - 1
                                Dim sColumnName As String = oPropertyValueTable.Columns.Item(k).ColumnName
                                If Not compDataTable.Columns.Contains(sColumnName) Then
                                    If oPropertyValueTable.Columns.Item(k).DataType Is System.Type.GetType("System.Double") Then
                                        compDataTable.Columns.Add(sColumnName, System.Type.GetType("System.Double"))
                                    Else
                                        compDataTable.Columns.Add(sColumnName, System.Type.GetType("System.String"))
                                    End If
                                End If
                                ' Booleans go through the same Yes/No conversion as in the first
                                ' overload, and all other types are copied unchanged.
                                If oPropertyValueTable.Columns.Item(k).DataType IsNot System.Type.GetType("System.Boolean") Then
                                    compDataTable.Rows(j)(sColumnName) = drSelectedRow.ItemArray(k)
                                Else
                                    If Not drSelectedRow.ItemArray(k) Is Nothing Then
                                        If drSelectedRow.ItemArray(k).ToString <> "" Then
                                            If CBool(drSelectedRow.ItemArray(k).ToString) Then
                                                compDataTable.Rows(j)(sColumnName) = oResManager.GetString("Yes")
                                            Else
                                                compDataTable.Rows(j)(sColumnName) = oResManager.GetString("No")
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Issues one query per optional property per model, so the round trips equal properties ×
    ''' models. For example, 10 properties and 50 models make 500 queries.
    ''' </summary>
    Private Sub PopulateOptionalProperties_Old(ByRef compDataTable As DataTable, ByVal compTypeId As Integer)
        ' Type 0 exits before any column is touched.
        If compTypeId = 0 Then
            Exit Sub
        End If
        If Not compDataTable Is Nothing And compDataTable.Rows.Count > 0 Then
            Dim sSql As String

            Dim keys(1) As DataColumn
            Dim key1 = compDataTable.Columns("ModelCodeID")
            key1.ColumnName = "ModelCodeID"
            key1.DataType = System.Type.GetType("System.Int32")
            keys(0) = key1
            ' Keyed on ModelCodeID like the batch versions, although rows here are addressed by
            ' position k.
            compDataTable.PrimaryKey = keys

            Dim oModelProTable As New DataTable
            oModelProTable = GetComponentModelProperties(compTypeId)

            If compDataTable.Rows.Count > 0 Then
                ' Properties form the outer loop and models the inner one, so each property column
                ' is filled for every model before the next property starts.
                For j As Integer = 0 To oModelProTable.Rows.Count - 1
                    If oModelProTable.Rows(j)("MandatoryItem") = False Then

                        ' PropertyDataType decides both the column type and whether Yes/No text is
                        ' written. The batch versions use the type of the returned column instead.
                        Dim nPropertyDataType As Integer = CInt(oModelProTable.Rows(j)("PropertyDataType").ToString)
                        Dim bIsPropertyNumeric As Boolean = IsNumericPropertyByDataType(nPropertyDataType)

                        Dim linkedTable As String = oModelProTable.Rows(j)("LinkedTableName").ToString
                        Dim sActualTableName As String = oModelProTable.Rows(j)("TableName").ToString
                        Dim sActualpropertyName As String = oModelProTable.Rows(j)("InternalName").ToString
                        Dim propertyfield As String = oModelProTable.Rows(j)("InternalFieldName").ToString
                        For k As Integer = 0 To compDataTable.Rows.Count - 1
                            ' Converts the cell itself rather than its text. Column 0 is again
                            ' taken as the model code.
                            Dim nModelcodeID As Integer = CInt(compDataTable.Rows(k)(0))
                            If oModelProTable.Rows(j).Item("UseMasterList") = False Then
                                ' Selects the linked table's column named by InternalName
                                ' directly, without brackets.
                                sSql = "Select ModelCodeID," & sActualpropertyName & " from " & linkedTable
                                sSql = sSql & " where " & linkedTable & ".ModelCodeid = " & nModelcodeID
                            Else
                                ' The lookup table is joined in the WHERE clause. A model whose
                                ' linked row has no matching lookup row therefore returns nothing,
                                ' and its cell stays empty.
                                sSql = "Select ModelCodeID," & propertyfield & " as " & sActualpropertyName & " from " & linkedTable & "," & sActualTableName
                                ' Example: linked table L, lookup table T, field F and model 4 end
                                ' the query with "where L.ModelCodeid = 4 And T.FID = L.FID ".
                                sSql = sSql & " where " & linkedTable & ".ModelCodeid = " & nModelcodeID & " And " & sActualTableName & "." & propertyfield & "ID = " & linkedTable & "." & propertyfield & "ID "
                            End If

                            Dim datTable As DataTable = Me.FillUsingAdapterAndReturnDataTable(sSql, "ComponentData")

                            ' A Nothing result leaves the model's cell as it was.
                            If Not datTable Is Nothing Then
                                ' Only the first returned row is read. An empty result also skips
                                ' column creation, so a property with no value for any model adds
                                ' no column.
                                If datTable.Rows.Count > 0 Then
                                    If Not compDataTable.Columns.Contains(sActualpropertyName) Then
                                        If bIsPropertyNumeric Then
                                            ' The new column is named from column 1 of the
                                            ' property row, while values are written under
                                            ' InternalName, so the two must agree.
                                            compDataTable.Columns.Add(oModelProTable.Rows(j)(1).ToString, System.Type.GetType("System.Double"))
                                        Else
                                            compDataTable.Columns.Add(oModelProTable.Rows(j)(1).ToString, System.Type.GetType("System.String"))
                                        End If
                                    End If

                                    ' Non-boolean values are stored as text, and a Double column
                                    ' converts that text on assignment.
                                    If Not IsYesNoProperty(nPropertyDataType) Then
                                        compDataTable.Rows(k)(sActualpropertyName) = datTable.Rows(0)(sActualpropertyName).ToString
                                    Else
                                        If datTable.Rows(0)(sActualpropertyName) = True Then
                                            compDataTable.Rows(k)(sActualpropertyName) = oResManager.GetString("Yes")
                                        Else
                                            compDataTable.Rows(k)(sActualpropertyName) = oResManager.GetString("No")
                                        End If
                                    End If

                                End If
                            End If
                            ' Cleared so that each model starts from a fresh query result.
                            datTable = Nothing
                        Next
                    End If
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns the component model list
    ''' </summary>
    ''' <param name="compTypeId">Type of component,pass the </param>
    ''' <param name="manufacturer"></param>
    ''' <param name="modelCode"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>

    Public Function GetComponentData(ByVal ApplicationID As Integer, ByVal compTypeId As Integer, ByVal manufacturer As String, modelCode As String, ByVal ModelFamily As String, ByVal UnitType As EnumUnitType, ByVal ModelsWithSymbols As Boolean, ByVal PartNumber As String) As DataTable
        ' Properties are added before unit conversion, so the conversion receives the table with
        ' the optional columns already in it. A Nothing model list is returned as is.
        Dim tblComp As DataTable = GetModelList(ApplicationID, compTypeId, manufacturer, modelCode, ModelsWithSymbols, False, ModelFamily, PartNumber)
        If Not tblComp Is Nothing Then
            ' Calls the overload without search criteria, with IsAccessory left False, so optional
            ' columns whose values are all empty are pruned.
            PopulateOptionalProperties(tblComp, compTypeId)
            ChangeTableValuesToCurntUnit(tblComp, UnitType)
        End If
        Return tblComp
    End Function
    ''' <summary>
    ''' Takes the same parameters in the same order as GetComponentData and returns Nothing when its
    ''' loader does.
    ''' </summary>
    Public Function GetComponentDataForHLM(ByVal ApplicationID As Integer, ByVal compTypeId As Integer, ByVal manufacturer As String, modelCode As String, ByVal ModelFamily As String, ByVal UnitType As EnumUnitType, ByVal ModelsWithSymbols As Boolean, ByVal PartNumber As String) As DataTable
        ' Same steps as GetComponentData, but the list is loaded through
        ' GetModelListWithPartNumber.
        Dim tblComp As DataTable = GetModelListWithPartNumber(ApplicationID, compTypeId, manufacturer, modelCode, ModelsWithSymbols, False, ModelFamily, PartNumber)
        If Not tblComp Is Nothing Then
            ' Also uses the non-accessory overload, so all-empty optional columns are dropped here
            ' as well.
            PopulateOptionalProperties(tblComp, compTypeId)
            ChangeTableValuesToCurntUnit(tblComp, UnitType)
        End If
        Return tblComp
    End Function

End Class
