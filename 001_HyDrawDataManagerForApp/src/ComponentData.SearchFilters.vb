' Builds SQL search predicates for model codes and narrows in-memory DataTables of component
' search results. User text is turned into a LIKE pattern by ProcessModelCode and appended to a
' caller-built query. That query compares against column values with separator characters
' stripped, so punctuation in the input or the data does not block a match. Result tables are
' filtered through ByRef parameters: numeric range and comparison checks delete rows while walking
' backward, and other conditions use DataTable.Select and replace the caller's table with a
' rebuilt clone. Other helpers fetch property values per model code ID, check whether results span
' more than one base model/manufacturer/type group, and read the model code IDs linked to a
' symbol.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Linq
Imports System.Data.OleDb
Imports System.Windows.Forms

Partial Public Class ComponentData
    Implements IDisposable
#Region "Variable Declarations"

#End Region

#Region "Functions in Progress in Shema Changes"

    ''' <summary>
    ''' Appends one "&lt;column&gt; LIKE '&lt;pattern&gt;' And " predicate to osql, so osql must
    ''' already end where a condition can follow. When OrderBy is True the trailing " And " is cut
    ''' off and an ORDER BY on the searched column closes the query. When it is False the dangling
    ''' And is left for the caller to extend. SearchBy selects the column: text containing "Base"
    ''' uses BaseModel, text containing "Part" uses PartNumber, and anything else uses ModelCode.
    ''' </summary>
    Private Function AddSearchByInQueryForXML(ByVal modelCode As String, ByVal SearchBy As String, ByVal osql As String, ByVal isStartsWith As Boolean, Optional ByVal OrderBy As Boolean = True) As String
        ' Quotes are doubled only after ProcessModelCode has built the pattern, so the literal
        ' stays valid SQL, for example O'B becomes O''B.
        modelCode = ProcessModelCode(modelCode, isStartsWith).Replace("'", "''")
        ' Forces a contains-match for ModelCode and PartNumber searches even when isStartsWith
        ' asked for a prefix. For example, "ABC" with isStartsWith True becomes "ABC%" in
        ' ProcessModelCode and then "%ABC%" here. Base model searches keep the prefix form.
        If Not modelCode.StartsWith("%") And Not SearchBy.Contains("Base") Then modelCode = "%" & modelCode
        ' ProcessModelCode always appends at least "%", so this test holds even for empty input;
        ' an empty model code becomes "%" and matches every non-null value.
        If modelCode <> String.Empty Then
            If SearchBy.Contains("Base") Then
                If UseSQLLibrary Then
                    ' The column value has -, /, *, space, | and \ removed before the LIKE,
                    ' mirroring the characters ProcessModelCode strips from the pattern. The N
                    ' prefix makes the literal Unicode on the SQL library path; the other path
                    ' uses a plain literal.
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(finaltable.BaseModel, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N" & "'" & modelCode & "' And "
                Else
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(finaltable.BaseModel, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE " & "'" & modelCode & "' And "
                End If
                ' " And " is five characters, so the Substring removes exactly the connector
                ' appended just above.
                If OrderBy Then osql = osql.Substring(0, osql.Length - " And ".Length) & " order by finaltable.BaseModel"
            ElseIf Not SearchBy.Contains("Part") Then
                If UseSQLLibrary Then
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(finaltable.ModelCode, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N" & "'" & modelCode & "' And "
                Else
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(finaltable.ModelCode, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE " & "'" & modelCode & "' And "
                End If
                If OrderBy Then osql = osql.Substring(0, osql.Length - " And ".Length) & " order by finaltable.ModelCode"
            ElseIf SearchBy.Contains("Part") Then
                If UseSQLLibrary Then
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ComponentPartNumber.PartNumber, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N" & "'" & modelCode & "' And "
                Else
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ComponentPartNumber.PartNumber, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE " & "'" & modelCode & "' And "
                End If
                If OrderBy Then osql = osql.Substring(0, osql.Length - " And ".Length) & " order by ComponentPartNumber.PartNumber"
            End If

        End If
        Return osql
    End Function

    ''' <summary>
    ''' Same as AddSearchByInQueryForXML, except no leading % is forced. With isStartsWith True,
    ''' base model and model code searches stay prefix matches, so "ABC" gives LIKE 'ABC%'.
    ''' </summary>
    Private Function AddSearchByInQueryForXMLNew(ByVal modelCode As String, ByVal SearchBy As String, ByVal osql As String, ByVal isStartsWith As Boolean, Optional ByVal OrderBy As Boolean = True) As String
        modelCode = ProcessModelCode(modelCode, isStartsWith).Replace("'", "''")
        ' Updating query based on search by, if search by contains value else skip this part of function and for empty value it will return all applicable records
        If modelCode <> String.Empty Then
            If SearchBy.Contains("Base") Then
                If UseSQLLibrary Then
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(finaltable.BaseModel, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N" & "'" & modelCode & "' And "
                Else
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(finaltable.BaseModel, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE " & "'" & modelCode & "' And "
                End If
                If OrderBy Then osql = osql.Substring(0, osql.Length - " And ".Length) & " order by finaltable.BaseModel"
            ElseIf Not SearchBy.Contains("Part") Then
                If UseSQLLibrary Then
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(finaltable.ModelCode, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N" & "'" & modelCode & "' And "
                Else
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(finaltable.ModelCode, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE " & "'" & modelCode & "' And "
                End If
                If OrderBy Then osql = osql.Substring(0, osql.Length - " And ".Length) & " order by finaltable.ModelCode"
            ElseIf SearchBy.Contains("Part") Then
                If UseSQLLibrary Then
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ComponentPartNumber.PartNumber, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE N" & "'" & modelCode & "' And "
                Else
                    osql = osql & " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ComponentPartNumber.PartNumber, '-', ''), '/', ''),'*',''),' ',''),'|',''),'\','') LIKE " & "'" & modelCode & "' And "
                End If
                If OrderBy Then osql = osql.Substring(0, osql.Length - " And ".Length) & " order by ComponentPartNumber.PartNumber"
            End If
        End If
        Return osql
    End Function

    ''' <summary>
    ''' Turns user wildcard text into a LIKE pattern. A leading * forces a contains-match, * becomes
    ''' %, ? becomes _, and the result always ends in %. Worked example with isStartsWith True and
    ''' "*12-3?": the * is dropped and isStartsWith becomes False, giving "%12-3?". Then "?" becomes
    ''' "_", giving "%12-3_". A "%" is appended, giving "%12-3_%". The "-" is stripped, leaving
    ''' "%123_%".
    ''' </summary>
    Private Function ProcessModelCode(ByVal ModelCode As String, ByVal isStartsWith As Boolean) As String
        Dim orStr As String = String.Empty
        'Replace * with % and ? with _ for the LIKE pattern
        If ModelCode.StartsWith("*") Then
            ' isStartsWith is a ByVal copy, so clearing it affects only this call.
            isStartsWith = False
            ModelCode = ModelCode.Remove(0, 1)
        End If

        If Not isStartsWith Then ModelCode = "%" & ModelCode

        ModelCode = ModelCode.Replace("*", "%")
        ModelCode = ModelCode.Replace("?", "_")


        ' Between them, these two lines always append exactly one trailing %. A pattern ending in
        ' _ gets it from the second line, and any other pattern gets it from the first.
        If Not ModelCode.EndsWith("_") Then ModelCode = ModelCode & "%"
        If Not ModelCode.EndsWith("%") Then ModelCode = ModelCode & "%"

        ' These are the characters the SQL REPLACE chain removes from the column, so "12/3" typed
        ' by the user still matches a stored "12-3". A * needs no stripping here because it was
        ' already turned into %.
        ModelCode = ModelCode.Replace("-", "").Replace("/", "").Replace(" ", "").Replace("\", "").Replace("|", "")

        Return ModelCode
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted literal of a DataTable.Select
    ''' expression.
    ''' </summary>
    Private Shared Function EscapeFilterValue(ByVal value As String) As String
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Produces the right-hand side of a Select comparison. Text that parses as an
    ''' invariant-culture number is written back in round-trip form with a dot decimal, so "2.50"
    ''' becomes 2.5. Anything else, such as "1,5" (Float does not allow thousands separators), falls
    ''' back to a quoted and escaped string.
    ''' </summary>
    Private Shared Function FormatFilterNumber(ByVal value As String) As String
        Dim number As Double
        If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
            Return number.ToString("R", CultureInfo.InvariantCulture)
        End If
        Return "'" & EscapeFilterValue(value) & "'"
    End Function

    ''' <summary>
    ''' Removes duplicate rows that share the same BaseModel, Manufacturer and ComponentTypeId key.
    ''' Because the loop runs from the last row upward, the highest-index row of each key is the one
    ''' kept. If exactly one distinct key remains, the caller's table is swapped back to the
    ''' untouched copy and False is returned. Otherwise the deduplicated table stays in place and
    ''' True is returned, which includes the case of an empty table.
    ''' </summary>
    Private Function IsMultipleModelFamily(ByRef otable As DataTable) As Boolean
        ' The copy is taken before any removal so the full row set can be restored in the
        ' single-family case.
        Dim otable1 As DataTable = otable.Copy
        Dim baseModelList As New List(Of String)
        Dim baseModel As String = String.Empty
        Dim manufacturer As String = String.Empty
        Dim componentTypeId As String = String.Empty
        ' Walking backward keeps the indices of rows not yet visited valid after Rows.Remove.
        For i As Integer = otable.Rows.Count - 1 To 0 Step -1
            baseModel = CStr(otable.Rows(i).Item("BaseModel"))
            manufacturer = CStr(otable.Rows(i).Item("Manufacturer"))
            componentTypeId = CStr(otable.Rows(i).Item("ComponentTypeId"))
            If baseModelList.Contains(baseModel & "|" & manufacturer & "|" & componentTypeId) Then
                otable.Rows.Remove(otable.Rows(i))
            Else
                baseModelList.Add(baseModel & "|" & manufacturer & "|" & componentTypeId)
            End If
        Next
        If otable.Rows.Count = 1 Then
            otable = otable1
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region "Funtion in Progress in Pumping Unit"

    ''' <summary>
    ''' Reads the first metadata row for the property to learn which table holds its values and how
    ''' the column is named. It then selects ModelCodeID plus that value for the given IDs. With no
    ''' master list the value column is read straight from the linked table. With a master list the
    ''' linked table is joined to the list table, and the value is aliased to InternalName, so both
    ''' branches return the same column name.
    ''' </summary>
    Private Function GetPropertyValuesWithModelCodeID(ByVal PropertyName As String, ByVal modelCodeIds As String) As DataTable
        Dim otable As DataTable
        Dim osql As String
        Dim oTableName As String
        Dim olinkedTable As String
        Dim oInternalName As String
        Dim oInternalFieldName As String
        otable = GetPropertyAttributes(PropertyName)
        olinkedTable = otable.Rows(0)("LinkedTableName").ToString
        oTableName = otable.Rows(0)("TableName").ToString
        oInternalName = otable.Rows(0)("InternalName").ToString
        oInternalFieldName = otable.Rows(0)("InternalFieldName").ToString
        Dim orwhere As String
        modelCodeIds = FormatIdList(modelCodeIds)
        orwhere = " where ModelCodeID IN (" & modelCodeIds & ")"
        If otable.Rows(0)("UseMasterList") = False Then
            osql = "Select ModelCodeID," & oInternalName & " from " & olinkedTable & " where ModelCodeID IN (" & modelCodeIds & ")"
        Else

            osql = ("Select ModelCodeID," & oInternalFieldName & " as " & oInternalName) & " from " & olinkedTable & "," & oTableName

            ' The join relies on both tables having a column named InternalFieldName plus "ID".
            ' For example, if InternalFieldName were "Color", the join would be on ColorID.
            osql = osql & " where " & oTableName & "." & oInternalFieldName & "ID = " & olinkedTable & "." & oInternalFieldName & "ID "
            osql = osql & " and ModelCodeID IN (" & modelCodeIds & ")"
        End If

        Return FillUsingAdapterAndReturnDataTable(osql, PropertyName)


    End Function

    ''' <summary>
    ''' Filters tempTable, which the caller passes ByRef, using SearchCriteria read as triples of
    ''' property, min and max. PropCond holds one operator per triple. ModelCodeID is first made the
    ''' Int32 primary key. Optional property columns are added only when every row shares one
    ''' component type. Any exception in the main block clears the table, so a failure yields no
    ''' rows rather than a partial filter.
    ''' </summary>
    Private Sub AddSearchProperties(ByRef tempTable As DataTable, ByVal SearchCriteria() As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType,
                             ByVal PropCond() As String, Optional ByVal oSearchPartNumber As Boolean = False, Optional ByVal oPartNumber As String = "")
        Dim OtableModelIDs As String = String.Empty
        Dim oProp As String
        Dim oMinValue As String
        Dim oMaxValue As String
        Dim index As Integer
        Dim key(1) As DataColumn
        Dim modelCodeColumn As DataColumn
        modelCodeColumn = tempTable.Columns("ModelCodeID")
        modelCodeColumn.ColumnName = "ModelCodeID"
        modelCodeColumn.DataType = Type.GetType("System.Int32")
        key(0) = modelCodeColumn
        tempTable.PrimaryKey = key
        Try

            ' The array starts with one element holding 0, and the first distinct type ID
            ' overwrites it. With no rows it keeps that 0, so the single-type call below still
            ' runs with type ID 0.
            Dim oComponentTypeID(0) As Integer
            Dim oCompTypeIDColl As New Collection

            Dim strComponentTypeId As String = String.Empty
            Try
                For i As Integer = 0 To tempTable.Rows.Count - 1
                    If i = 0 Then
                        ' The comma list is built from column 0 of each row. Only its emptiness is
                        ' tested later, as a sign that rows were read.
                        strComponentTypeId = tempTable.Rows(i).Item(0)
                    Else
                        strComponentTypeId = strComponentTypeId & "," & tempTable.Rows(i).Item(0)
                    End If
                    'Adding ComponentTypeIDs so the subquery for adding optional properties is not executed everytime. Use existing
                    'componentTypeId and proceed to the next row in the datatable

                    If oCompTypeIDColl.Contains(tempTable.Rows(i).Item("componenttypeid")) = False Then
                        ' The Collection is keyed by the type ID itself, so Contains on the next
                        ' line finds duplicates without a scan.
                        oCompTypeIDColl.Add(tempTable.Rows(i).Item("componenttypeid"), tempTable.Rows(i).Item("componenttypeid"))

                        ReDim Preserve oComponentTypeID(0 To oCompTypeIDColl.Count - 1)
                        oComponentTypeID(oCompTypeIDColl.Count - 1) = tempTable.Rows(i).Item("componenttypeid")

                    End If
                Next
            Catch ex As Exception

            End Try

            ' Optional property columns are populated only when exactly one distinct component
            ' type is present.
            If oComponentTypeID.Length = 1 Then PopulateOptionalProperties(tempTable, oComponentTypeID(0), SearchCriteria)

            If strComponentTypeId <> String.Empty Then
                ' The key is dropped and pending changes accepted before rows are deleted or the
                ' table is rebuilt. After AcceptChanges, RemoveAt deletes rows outright instead of
                ' leaving them marked.
                tempTable.PrimaryKey = Nothing
                tempTable.AcceptChanges()
                ' Index is the same variable as index, since VB names ignore case. Each step reads
                ' one triple. index / 3 picks that triple's operator, so index 6 uses PropCond(2).
                For Index = 0 To SearchCriteria.Length - 1 Step +3
                    oProp = CStr(SearchCriteria(Index))
                    oMinValue = CStr(SearchCriteria(Index + 1))
                    oMaxValue = CStr(SearchCriteria(Index + 2))
                    Dim oPropVal As Double = 0
                    'if Min Value and Max value both are populated
                    If oMinValue <> String.Empty And oMaxValue <> String.Empty Then

                        ' Iterates backward so RemoveAt does not skip the row that slides into the
                        ' freed position. Null or unparsable values count as 0, so a min 0, max 10
                        ' range keeps them while a min 5 range drops them.
                        For K = tempTable.Rows.Count - 1 To 0 Step -1

                            oPropVal = 0
                            If Not IsDBNull(tempTable.Rows(K).Item(oProp)) Then
                                Double.TryParse(tempTable.Rows(K).Item(oProp).ToString, oPropVal)
                            End If

                            ' CDbl uses the current culture and throws on non-numeric bounds; the
                            ' outer Catch then clears the whole table.
                            If oPropVal >= CDbl(oMinValue) And oPropVal <= CDbl(oMaxValue) Then
                                Continue For
                            Else
                                Try
                                    tempTable.Rows.RemoveAt(K)
                                Catch ex As Exception
                                End Try
                                tempTable.AcceptChanges()
                            End If
                        Next
                        'else only min Or Max is Populated
                    ElseIf oMinValue <> String.Empty Then
                        Dim DataTypeID As Integer = GetPropertyDataTypeID(oProp)
                        Dim oExpression As String
                        ' Yes/No properties match the stored strings 'YES' or 'NO'. Any input
                        ' other than no or false selects 'YES'.
                        If IsYesNoDataType(DataTypeID) = True Then
                            If oMinValue.Trim.ToUpper = "YES" Or oMinValue.Trim.ToUpper = "TRUE" Then
                                oExpression = oProp & "='YES'"
                            ElseIf oMinValue.Trim.ToUpper = "NO" Or oMinValue.Trim.ToUpper = "FALSE" Then
                                oExpression = oProp & "='NO'"
                            Else
                                oExpression = oProp & "='YES'"
                            End If
                        ElseIf IsNumericPropertyByDataType(DataTypeID) Then
                            ' For numeric properties "=" is a string prefix match, so 12 also
                            ' matches 120 and 12.5. Other operators compare against a quoted
                            ' literal.
                            If PropCond(index / 3) = "=" Then
                                oExpression = "Convert(" & oProp & ",System.String) LIKE '" & EscapeFilterValue(oMinValue.Trim) & "%'"
                            Else
                                oExpression = oProp & PropCond(index / 3) & "'" & EscapeFilterValue(oMinValue.Trim) & "'"
                            End If
                        ElseIf IsPropertyCurencyType(DataTypeID) Then
                            Dim ovalue As Double
                            Double.TryParse(oMinValue.Trim, ovalue)
                            ' Unparsable currency input becomes 0. The number is written in
                            ' invariant round-trip form so the expression parser reads a dot
                            ' decimal.
                            oExpression = "Convert(" & oProp & ",System.Double)" & PropCond(index / 3) & " " & ovalue.ToString("R", CultureInfo.InvariantCulture)
                        Else
                            oExpression = ExpressionBuild(PropCond(index / 3), oMinValue, oProp)
                        End If
                        ' A missing column is added empty so Select does not throw. Every row then
                        ' holds null in it, so the filter on it matches no rows.
                        If Not tempTable.Columns.Contains(oProp) Then tempTable.Columns.Add(oProp)
                        Dim dr() As DataRow = tempTable.Select(oExpression) 'Retrieves a collection of rows from which is an array of

                        ' Matching rows are copied value by value into a clone, and the caller's
                        ' reference is replaced through ByRef. No match leaves an empty table with
                        ' the same columns.
                        If dr.GetUpperBound(0) >= 0 Then
                            Dim tmpTable As DataTable = tempTable.Clone
                            Dim newRow As DataRow = Nothing
                            For i As Integer = 0 To dr.GetUpperBound(0)
                                newRow = tmpTable.NewRow
                                For j As Integer = 0 To tempTable.Columns.Count - 1
                                    newRow(j) = dr(i)(j)
                                Next
                                tmpTable.Rows.Add(newRow)
                            Next
                            tempTable = tmpTable.Copy
                        Else
                            tempTable.Clear()
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
            tempTable.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Narrows oDataTable in place. An optional PartNumber prefix is applied first, then each
    ''' triple of property, min and max from SearchCriteria with its operator from PropCondtion.
    ''' Unlike AddSearchProperties, this method tolerates Nothing entries, skips the value "any" and
    ''' never adds missing columns. Filters on a missing column are skipped and leave the rows in
    ''' place.
    ''' </summary>
    Private Sub FilterSearchResults(ByRef oDataTable As DataTable, ByVal SearchCriteria() As String, ByVal PropCondtion() As String, Optional ByVal oPartNumber As String = "")


        Dim oProp As String
        Dim oMinvalue As String
        Dim oMaxValue As String
        oDataTable.PrimaryKey = Nothing

        Dim oExpression As String = String.Empty
        oDataTable.AcceptChanges()
        Dim oPropVal As Double = 0


        ' A failure in the part number filter is swallowed and leaves the table unfiltered by part
        ' number.
        If oPartNumber <> "" Then
            Try
                oExpression = "PartNumber LIKE '" & EscapeFilterValue(oPartNumber.Trim) & "%'"
                Dim dr() As DataRow = oDataTable.Select(oExpression) 'Retrieves a collection of rows from which is an array of
                If dr.GetUpperBound(0) >= 0 Then
                    Dim tmpTable As DataTable = oDataTable.Clone
                    Dim newRow As DataRow = Nothing
                    For i As Integer = 0 To dr.GetUpperBound(0)
                        newRow = tmpTable.NewRow
                        For j As Integer = 0 To oDataTable.Columns.Count - 1
                            newRow(j) = dr(i)(j)
                        Next
                        tmpTable.Rows.Add(newRow)
                    Next
                    oDataTable = tmpTable.Copy
                Else
                    oDataTable.Clear()
                End If
            Catch ex As Exception
            End Try
        End If

        For index As Integer = 0 To SearchCriteria.Length - 1 Step +3
            oProp = CStr(SearchCriteria(index))
            oMinvalue = CStr(SearchCriteria(index + 1))
            oMaxValue = CStr(SearchCriteria(index + 2))
            'if Min Value and Max value both are populated
            If Not oMinvalue Is Nothing AndAlso Not oMaxValue Is Nothing AndAlso oMaxValue.Trim <> String.Empty Then
                If oMinvalue.Trim <> String.Empty And oMaxValue.Trim <> String.Empty Then

                    ' Same backward range check as in AddSearchProperties: nulls count as 0, and
                    ' non-numeric bounds make CDbl throw, with no Catch around it in this method.
                    For K As Integer = oDataTable.Rows.Count - 1 To 0 Step -1

                        oPropVal = 0
                        If Not IsDBNull(oDataTable.Rows(K).Item(oProp)) Then
                            Double.TryParse(oDataTable.Rows(K).Item(oProp).ToString, oPropVal)
                        End If

                        If oPropVal >= CDbl(oMinvalue) And oPropVal <= CDbl(oMaxValue) Then
                            Continue For
                        Else
                            Try
                                oDataTable.Rows.RemoveAt(K)
                            Catch ex As Exception
                            End Try
                            oDataTable.AcceptChanges()
                        End If
                    Next
                End If

                'else only min Or Max is Populated
            ElseIf Not oMinvalue Is Nothing Then
                ' The value "any", in any letter case and with surrounding spaces, means no filter
                ' for this property.
                If oMinvalue.Trim <> String.Empty And Not oMinvalue.ToLower.Trim.Equals("any") Then
                    'Exact search 
                    If PropCondtion(index / 3).Trim = "=" Then
                        ' Non-numeric properties compare against a quoted string. Numeric ones go
                        ' through FormatFilterNumber so the literal is culture-independent.
                        If Not IsNumericProperty(oProp.Trim) Then
                            oExpression = oProp & " " & PropCondtion(index / 3).Trim & " '" & EscapeFilterValue(oMinvalue.Trim) & "'"
                        Else
                            oExpression = oProp & " " & PropCondtion(index / 3).Trim & " " & FormatFilterNumber(oMinvalue.Trim) & ""
                        End If
                        If oDataTable.Columns.Contains(oProp.Trim) Then
                            Dim dr() As DataRow = oDataTable.Select(oExpression) 'Retrieves a collection of rows from which is an array of
                            If dr.GetUpperBound(0) >= 0 Then
                                Dim tmpTable As DataTable = oDataTable.Clone
                                Dim newRow As DataRow = Nothing
                                For i As Integer = 0 To dr.GetUpperBound(0)
                                    newRow = tmpTable.NewRow
                                    For j As Integer = 0 To oDataTable.Columns.Count - 1
                                        newRow(j) = dr(i)(j)
                                    Next
                                    tmpTable.Rows.Add(newRow)
                                Next
                                oDataTable = tmpTable.Copy
                            Else
                                oDataTable.Clear()
                            End If
                        End If
                    Else

                        ' Only ">=" and "<=" remove rows here; any other operator keeps every row.
                        ' The trimmed operator is written back into the caller's array.
                        PropCondtion(index / 3) = PropCondtion(index / 3).Trim
                        Dim ovalue As Double = 0
                        ' An unparsable min leaves ovalue at 0, so ">=" then keeps every row with
                        ' a non-negative value.
                        Double.TryParse(oMinvalue.Trim, ovalue)

                        For K As Integer = oDataTable.Rows.Count - 1 To 0 Step -1
                            If oDataTable.Columns.Contains(oProp) Then
                                If Not IsDBNull(oDataTable.Rows(K).Item(oProp)) Then
                                    Double.TryParse(oDataTable.Rows(K).Item(oProp).ToString, oPropVal)
                                Else
                                    oPropVal = 0
                                End If
                                If PropCondtion(index / 3).Trim = ">=" Then
                                    If oPropVal >= ovalue Then Continue For
                                    Try
                                        oDataTable.Rows.RemoveAt(K)
                                    Catch ex As Exception
                                    End Try
                                    oDataTable.AcceptChanges()
                                ElseIf PropCondtion(index / 3).Trim = "<=" Then
                                    If oPropVal <= ovalue Then Continue For
                                    Try
                                        oDataTable.Rows.RemoveAt(K)
                                    Catch ex As Exception
                                    End Try
                                    oDataTable.AcceptChanges()
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Filters pump/motor adaptor results against fixed columns. param1value1 is a minimum Length,
    ''' param2value1 is matched as a substring of FrameSize (held in param1), and param3value1 is
    ''' matched as a substring of Pumpmount (held in param2). The filters run in order: part number
    ''' prefix, length, frame size, pump mount. Each step narrows the table left by the one before
    ''' it.
    ''' </summary>
    Private Sub FilterSearchResultsforPumpMotorAdaptor(ByRef oDataTable As DataTable, ByVal param1value1 As String,
                                                       ByVal param2value1 As String, ByVal param3value1 As String, Optional ByVal oPartNumber As String = "")
        Dim oProp As String = "Length"
        Dim param1 As String = "FrameSize"
        Dim param2 As String = "Pumpmount"

        Dim param1operator As String = ">="
        Dim param2operator As String = "="
        Dim param3operator As String = "="

        oDataTable.PrimaryKey = Nothing
        Dim oExpression As String = String.Empty
        oDataTable.AcceptChanges()
        Dim oPropVal As Double = 0

        ' Unlike FilterSearchResults, this part number filter is not wrapped in a Try, so an
        ' expression error reaches the caller.
        If oPartNumber <> "" Then
            oExpression = "PartNumber LIKE '" & EscapeFilterValue(oPartNumber.Trim) & "%'"
            Dim dr() As DataRow = oDataTable.Select(oExpression) 'Retrieves a collection of rows from which is an array of

            If dr.GetUpperBound(0) >= 0 Then
                Dim tmpTable As DataTable = oDataTable.Clone
                Dim newRow As DataRow = Nothing
                For i As Integer = 0 To dr.GetUpperBound(0)
                    newRow = tmpTable.NewRow
                    For j As Integer = 0 To oDataTable.Columns.Count - 1
                        newRow(j) = dr(i)(j)
                    Next
                    tmpTable.Rows.Add(newRow)
                Next
                oDataTable = tmpTable.Copy
            Else
                oDataTable.Clear()
            End If
        End If

        'if Min Value then
        If param1value1.Trim <> String.Empty Then

            ' Rows whose Length is below the minimum are removed, with a null Length counted as 0.
            ' CDbl throws on a non-numeric minimum, and nothing here catches it.
            For K As Integer = oDataTable.Rows.Count - 1 To 0 Step -1

                oPropVal = 0
                If Not IsDBNull(oDataTable.Rows(K).Item(oProp)) Then
                    Double.TryParse(oDataTable.Rows(K).Item(oProp).ToString, oPropVal)
                End If
                If oPropVal >= CDbl(param1value1) Then
                    Continue For
                Else
                    Try
                        oDataTable.Rows.RemoveAt(K)
                    Catch ex As Exception

                    End Try

                    oDataTable.AcceptChanges()
                End If
            Next
            'else only min Or Max is Populated

        ElseIf param1value1.Trim <> String.Empty Then
            If param1operator.Trim = "=" Then
                If Not IsNumericProperty(oProp.Trim) Then
                    oExpression = oProp & " " & param1operator.Trim & " '" & EscapeFilterValue(param1value1.Trim) & "'"
                Else
                    oExpression = oProp & " " & param1operator.Trim & " " & FormatFilterNumber(param1value1.Trim) & ""
                End If
                If Not oDataTable.Columns.Contains(oProp.Trim) Then
                    Dim PropName As String = GetPropertyDisplayname(oProp.Trim)
                    MsgBox(oResManager.GetString("Property") & " " & PropName & " " & oResManager.GetString("DoesnotExistInModelProperty"), , Caption)
                    Exit Sub
                End If
                Dim dr() As DataRow = oDataTable.Select(oExpression) 'Retrieves a collection of rows from which is an array of

                If dr.GetUpperBound(0) >= 0 Then
                    Dim tmpTable As DataTable = oDataTable.Clone
                    Dim newRow As DataRow = Nothing
                    For i As Integer = 0 To dr.GetUpperBound(0)
                        newRow = tmpTable.NewRow
                        For j As Integer = 0 To oDataTable.Columns.Count - 1
                            newRow(j) = dr(i)(j)
                        Next
                        tmpTable.Rows.Add(newRow)
                    Next
                    oDataTable = tmpTable.Copy
                Else
                    oDataTable.Clear()
                End If
            Else
                param1operator = param1operator.Trim
                Dim ovalue As Double = 0
                Double.TryParse(param1value1.Trim, ovalue)
                For K As Integer = oDataTable.Rows.Count - 1 To 0 Step -1
                    oPropVal = 0
                    If Not IsDBNull(oDataTable.Rows(K).Item(oProp)) Then
                        Double.TryParse(oDataTable.Rows(K).Item(oProp).ToString, oPropVal)
                    Else

                    End If
                    If param1operator.Trim = ">=" Then
                        If oPropVal >= ovalue Then Continue For

                        Try
                            oDataTable.Rows.RemoveAt(K)
                        Catch ex As Exception
                        End Try
                        oDataTable.AcceptChanges()

                    ElseIf param1operator.Trim = "<=" Then
                        If oPropVal <= ovalue Then Continue For

                        Try
                            oDataTable.Rows.RemoveAt(K)
                        Catch ex As Exception
                        End Try
                        oDataTable.AcceptChanges()

                    End If

                Next
            End If
        End If

        ' The test is on the untrimmed value. A whitespace-only entry therefore trims to '%%',
        ' which matches every row with a non-null FrameSize.
        If param2value1 <> "" Then

            oExpression = param1 & " LIKE  " & "'%" & EscapeFilterValue(param2value1.Trim) & "%'"
            Dim dr() As DataRow = oDataTable.Select(oExpression) 'Retrieves a collection of rows from which is an array of

            If dr.GetUpperBound(0) >= 0 Then
                Dim tmpTable As DataTable = oDataTable.Clone
                Dim newRow As DataRow = Nothing
                For i As Integer = 0 To dr.GetUpperBound(0)
                    newRow = tmpTable.NewRow
                    For j As Integer = 0 To oDataTable.Columns.Count - 1
                        newRow(j) = dr(i)(j)
                    Next
                    tmpTable.Rows.Add(newRow)
                Next
                oDataTable = tmpTable.Copy
            Else
                oDataTable.Clear()
            End If
        End If

        If param3value1 <> "" Then

            ' The pump mount filter uses the same contains-match against Pumpmount.
            oExpression = param2 & " LIKE " & "'%" & EscapeFilterValue(param3value1.Trim) & "%'"
            Dim dr() As DataRow = oDataTable.Select(oExpression) 'Retrieves a collection of rows from which is an array of

            If dr.GetUpperBound(0) >= 0 Then
                Dim tmpTable As DataTable = oDataTable.Clone
                Dim newRow As DataRow = Nothing
                For i As Integer = 0 To dr.GetUpperBound(0)
                    newRow = tmpTable.NewRow
                    For j As Integer = 0 To oDataTable.Columns.Count - 1
                        newRow(j) = dr(i)(j)
                    Next
                    tmpTable.Rows.Add(newRow)
                Next
                oDataTable = tmpTable.Copy
            Else
                oDataTable.Clear()
            End If
        End If
    End Sub

#End Region

#Region "GetLinkedModelCodeID"
    ''' <summary>
    ''' Returns the model code IDs linked to a symbol within one library as a 1-based Collection of
    ''' Integers. The Collection is empty when there are no links. Nothing is returned when no
    ''' reader is obtained, or when a value fails to parse, which includes a null ModelCodeID.
    ''' </summary>
    Public Function GetLinkedModelCodeID(ByVal symbolName As String, ByVal libraryID As Integer) As Collection
        Dim ssql As String
        Dim oPartsdata As Data.OleDb.OleDbDataReader
        Dim ocoll As Collection
        If UseSQLLibrary Then
            ' The N prefix makes the symbol name a Unicode literal on the SQL library path.
            ' AddQuotes supplies the surrounding quotes.
            ssql = "SELECT ModelCodeID From SymbolComponentLink Where SymbolName = N" & AddQuotes(symbolName) & " and LibraryID =" & libraryID
        Else
            ssql = "SELECT ModelCodeID From SymbolComponentLink Where SymbolName = " & AddQuotes(symbolName) & " and LibraryID =" & libraryID
        End If

        oPartsdata = GetDataReaderReader(ssql)
        If Not oPartsdata Is Nothing Then
            ocoll = New Collection
            Try
                While oPartsdata.Read()
                    ocoll.Add(Integer.Parse(oPartsdata.Item("ModelCodeID").ToString), , , )
                End While
                ' The reader is closed on both the success and the failure path, so the Collection
                ' is returned only after the reader is released.
                oPartsdata.Close()
                Return ocoll
            Catch ex As Exception
                oPartsdata.Close()
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

#End Region
End Class
