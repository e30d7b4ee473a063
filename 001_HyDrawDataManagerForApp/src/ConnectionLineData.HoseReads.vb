Option Explicit On

Imports System
Imports HyDrawDataManagerForApp.MiscFunctions

Partial Public Class ConnectionLineData
    Implements IDisposable

    'Displays the properties of Hose in settings file for Tube/Pipe.
    Public Function GetHoses(ByVal LineType As String, ByVal oProperties() As String) As DataTable
        ' Returns one row per PipesNTubes line of the given line type, with RatedPressure,
        ' NominalSize and one column per requested property taken from a table named "TableName"
        ' plus that property. With more than 15 properties, the joins are split into groups. Each
        ' group is wrapped as a derived table aliased Table1, Table2 and so on, and consecutive
        ' groups are left-joined on PipesNTubes.LineID.
        Dim strSQL As String, strTab1 As String, strSelect As String
        Dim i1 As String, temp1 As String, temp2 As String
        Dim strFrom As String, strWhere As String, strOrderBy As String, iCnt As Integer
        Dim strPropName As String, strTab2 As String, strBaseTable As String, strJoin As String
        strTab1 = "Table1"
        ' The "Table1." prefix qualifies the base columns, the WHERE filter and the ORDER BY
        ' against the first group's alias. It is only set on the grouped path.
        If oProperties.Length > 15 Then strTab2 = strTab1 + "."
        Dim dtPipes As New DataTable
        strSelect = "Select " & strTab2 & "PipesNTubes.LineID, " & strTab2 & "PipesNTubes.RatedPressure as RatedPressure, " & strTab2 & "PipesNTubes.NominalSize as NominalSize"
        strBaseTable = "PipesNTubes"
        ' With 15 or fewer properties the grouping is not used, and GetHosesForLessProps builds a
        ' single nested join instead.
        If Not oProperties.Length > 15 Then
            Return GetHosesForLessProps(LineType, oProperties)
        End If
        If oProperties.Length = 1 Then
            strPropName = "TableName" & oProperties(0)
            If CheckIfTableExists(strPropName) Then
                strSelect = strSelect & ", " & strPropName & "." & oProperties(0)
                temp2 = temp2 & "("
                strFrom = strBaseTable & " left Join " & strPropName & " On PipesNTubes.LineID = " & strPropName & ".LineID)"
            End If
        Else
            ' Per-group state: temp2 is the group's opening "((SELECT * From " plus one "(" per
            ' join, strJoin is PipesNTubes followed by that group's join clauses, and temp1 keeps
            ' the previous group's alias.
            temp2 = " (( SELECT * From "
            temp1 = strTab1
            strJoin = strBaseTable
            'Lets Pipe Line display work when selecing Specific Requirements property in settings file
            For iCnt = 0 To oProperties.Length - 1

                ' Index 0 is joined whenever its table exists. Later indices skip RatedPressure
                ' and NominalSize, which are already selected from PipesNTubes.
                If iCnt = 0 Then
                    strPropName = "TableName" & oProperties(0)
                    If CheckIfTableExists(strPropName) Then
                        ' Columns are named in three parts (group alias, property table, column),
                        ' so a column is reached through the derived table that holds its join.
                        strSelect = strSelect & ", " & strTab1 & "." & strPropName & "." & oProperties(0)
                        temp2 = temp2 & "("
                        strJoin = strJoin & " left Join " & strPropName & " On PipesNTubes.LineID = " & strPropName & ".LineID)"
                    End If

                Else
                    'Lets Pipe Line display work when selecing Specific Requirements property in settings file
                    If oProperties(iCnt) <> "RatedPressure" And oProperties(iCnt) <> "NominalSize" Then
                        strPropName = "TableName" & oProperties(iCnt)
                        ' A property whose "TableName" table does not exist is left out of both
                        ' the select list and the joins, without any error.
                        If CheckIfTableExists("TableName" & oProperties(iCnt)) Then
                            strSelect = strSelect & ", " & strTab1 & "." & strPropName & "." & oProperties(iCnt)
                            temp2 = temp2 & "("
                            strJoin = strJoin & " left Join " & strPropName & " On PipesNTubes.LineID = " & strPropName & ".LineID)"
                        End If
                    End If
                End If

                ' A group closes at each index that is a positive multiple of 15 and at the last
                ' index. With 20 properties, the first group holds indices 0–15 (16 joins) and the
                ' second holds 16–19.
                If (iCnt > 0 And iCnt Mod 15 = 0) Or iCnt = oProperties.Length - 1 Then
                    ' Trim drops the leading space and Remove drops the last "(". A group with n
                    ' joins then opens "((" plus n−1 parens against n join closings and the ")"
                    ' after the alias, so the parens balance. If no join was added, the extra ")"
                    ' on strJoin closes the SELECT paren instead.
                    If temp2.EndsWith("(") Then temp2 = temp2.Trim.Remove(temp2.Length - 2, 1) Else strJoin = strJoin & ")"
                    strFrom = strFrom & temp2 & strJoin & " As " & strTab1 & ")"
                    'Licensed Vendor Specific Hose Condition returns the Value set in Size Criteria.
                    If oProperties.Length > 15 Then
                        ' temp1 differs from strTab1 only from the second group on, so each later
                        ' group gets an On clause tying it to the previous one. For 20 properties,
                        ' index 19 adds "On Table1.PipesNTubes.LineID =
                        ' Table2.PipesNTubes.LineID)", and its matching "(" is collected in
                        ' strWhere.
                        If (Math.Floor(iCnt) / 15 > 1 Or iCnt = oProperties.Length - 1) And temp1 <> strTab1 Then
                            strWhere = strWhere & "("
                            strFrom = strFrom & " On " & temp1 & ".PipesNTubes.LineID = " & strTab1 & ".PipesNTubes.LineID) "
                        End If

                        ' Unless this is the last index, a left join is opened for the next group,
                        ' and the alias and per-group strings are reset.
                        If Not (iCnt = oProperties.Length - 1) Then
                            strFrom = strFrom & " left Join "
                            ' This gives the next alias number: 2 at index 15, 3 at index 30. i1
                            ' holds it as text for building "Table" & i1.
                            i1 = If(Math.Floor(iCnt / 15) > 0, Math.Floor(iCnt / 15) + 1, i1)
                            temp1 = strTab1
                            strTab1 = "Table" & i1
                            temp2 = " (( SELECT * From "
                            strJoin = strBaseTable
                        End If
                    End If
                End If
            Next
        End If
        ' strWhere contains only the opening parens for the On clauses. Prefixing them makes each
        ' later group join onto the result of the groups before it.
        strFrom = strWhere & strFrom

        Dim strTypensubtype As String, LineType1 As String
        LineType1 = AddQuotes(LineType)
        ' The N prefix marks the quoted line type as a Unicode string literal in SQL Server
        ' syntax.
        If UseSQLLibrary Then LineType1 = "N" & LineType1
        ' The line type is resolved to its LineTypeID through a subquery on ConnectionLineType. An
        ' unknown name matches no ID and yields no rows.
        strTypensubtype = " where " & strTab2 & "PipesNTubes.LineTypeID =(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" & LineType1 & ")"
        strOrderBy = " order by " & strTab2 & "PipesNTubes.LineID"

        strSQL = strSelect & " From " & strFrom & strTypensubtype & strOrderBy

        ' The same SQL is rerun below if the table comes back Nothing or empty.
        dtPipes = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")

        'Some old pscx files have old type fields, so retry with the old column name.
        If dtPipes Is Nothing OrElse dtPipes.Rows.Count = 0 Then
            strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
            dtPipes = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
        End If

        Return dtPipes

    End Function

    ''' <summary>
    ''' Builds one nested left-join chain from PipesNTubes to each existing property table and
    ''' returns the same column shape as GetHoses. At least one property is needed, since index 0 is
    ''' read without a length check.
    ''' </summary>
    Public Function GetHosesForLessProps(ByVal LineType As String, ByVal oProperties() As String) As DataTable
        Dim strSQL As String, strSelect As String
        Dim strFrom As String, strOrderBy As String, iCnt As Integer
        Dim strPropName As String, strTab2 As String, strTypensubtype As String, LineType1 As String

        Dim dtPipes As New DataTable
        strSelect = "Select PipesNTubes.LineID, PipesNTubes.RatedPressure as RatedPressure, PipesNTubes.NominalSize as NominalSize "
        strFrom = " From "
        strTab2 = "PipesNTubes"
        ' Both branches treat the first property the same way. The loop below only adds the
        ' remaining ones.
        If oProperties.Length = 1 Then
            strPropName = "TableName" & oProperties(0)
            If CheckIfTableExists(strPropName) Then
                strSelect = strSelect & "," & strPropName & "." & oProperties(0)
                strFrom = strFrom & "("
                ' Each join adds one "(" after " From " and one join clause ending in ")". Two
                ' properties A and B give " From ((PipesNTubes left Join TableNameA On …) left
                ' Join TableNameB On …)".
                strTab2 = strTab2 & " left Join " & strPropName & " On PipesNTubes.LineID = " & strPropName & ".LineID)"
            End If
        Else
            strPropName = "TableName" & oProperties(0)
            If CheckIfTableExists(strPropName) Then
                strSelect = strSelect & "," & strPropName & "." & oProperties(0)
                strFrom = strFrom & "("
                strTab2 = strTab2 & " left Join " & strPropName & " On PipesNTubes.LineID = " & strPropName & ".LineID)"
            End If
            For iCnt = 1 To oProperties.Length - 1
                ' As in GetHoses, only indices after 0 are screened for RatedPressure and
                ' NominalSize, because those columns already come from PipesNTubes.
                If oProperties(iCnt) <> "RatedPressure" And oProperties(iCnt) <> "NominalSize" Then
                    strPropName = "TableName" & oProperties(iCnt)
                    If CheckIfTableExists("TableName" & oProperties(iCnt)) Then
                        strSelect = strSelect & "," & strPropName & "." & oProperties(iCnt)
                        strFrom = strFrom & "("
                        strTab2 = strTab2 & " left Join " & strPropName & " On PipesNTubes.LineID = " & strPropName & ".LineID)"
                    End If
                End If
            Next
        End If

        LineType1 = AddQuotes(LineType)
        If UseSQLLibrary Then LineType1 = "N" & LineType1
        ' This is the same line-type subquery as GetHoses, without a table alias, because no
        ' derived tables are built here.
        strTypensubtype = " where PipesNTubes.LineTypeID =(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" & LineType1 & ")"
        strOrderBy = " order by PipesNTubes.LineID"

        strSQL = strSelect & strFrom & strTab2 & strTypensubtype & strOrderBy

        dtPipes = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")

        'Some old pscx files have old type fields, so retry with the old column name.
        If dtPipes Is Nothing OrElse dtPipes.Rows.Count = 0 Then
            strSQL = strSQL.Replace("LineTypeInternalName", "LineType")
            dtPipes = FillUsingAdapterAndReturnDataTable(strSQL, "PipesNTubes")
        End If

        Return dtPipes

    End Function

    ''' <summary>
    ''' Returns display-property rows for the IDs in the first column of DisplayPropIDs, ordered by
    ''' PropIndex. The rows combine display settings, the linked ConnectionProperty and any
    ''' ConnectionDesignProperty data.
    ''' </summary>
    Public Function GetDisplayPropertyInfoWithPropDetails(ByVal DisplayPropIDs As DataTable) As DataTable
        Dim strSQL As String
        Dim bolDesignProp As Boolean = False

        Dim strPropIDList, strDesignSQL As String
        strPropIDList = String.Empty
        ' The IDs are joined into a comma list for an SQL IN clause, for example "3,7,12". They
        ' are inserted as text without quotes.
        If DisplayPropIDs.Rows.Count = 1 Then
            strPropIDList = strPropIDList & DisplayPropIDs.Rows(0).Item(0).ToString
        ElseIf DisplayPropIDs.Rows.Count > 1 Then
            strPropIDList = strPropIDList & DisplayPropIDs.Rows(0).Item(0).ToString
            For Ctr As Integer = 1 To DisplayPropIDs.Rows.Count - 1
                strPropIDList = strPropIDList & "," & DisplayPropIDs.Rows(Ctr).Item(0).ToString
            Next
        End If
        ' An empty list becomes "NULL", so "In (NULL)" stays valid SQL and matches no rows.
        If strPropIDList = String.Empty Then strPropIDList = "NULL"


        ' This probe only checks whether any requested ID is flagged as a design property. It
        ' decides the join type below.
        strDesignSQL = "Select * from ConnectionDisplayPropertyInfo where DisplayPropID In (" & strPropIDList & ") and isDesignProperty <> 0"

        Dim isDesignPropertyTable As DataTable

        isDesignPropertyTable = FillUsingAdapterAndReturnDataTable(strDesignSQL, "isDesignProperty")

        If isDesignPropertyTable.Rows.Count > 0 Then
            bolDesignProp = True
        End If

        strSQL = "Select  ConnectionDisplayPropertyInfo.DisplayPropID ,ConnectionDisplayPropertyInfo.isDesignProperty,ConnectionDisplayPropertyInfo.Prefix,"
        strSQL = strSQL & " ConnectionDisplayPropertyInfo.Suffix, ConnectionDisplayPropertyInfo.ShowUnit, ConnectionDisplayPropertyInfo.PropIndex,"
        strSQL = strSQL & "ConnectionProperty.PropertyID, ConnectionProperty.InternalName,"
        strSQL = strSQL & " ConnectionProperty.DisplayName, ConnectionProperty.PropertyDataType, ConnectionProperty.UnitCategory, "
        strSQL = strSQL & " ConnectionDesignProperty.InternalName as DesignInternalName, ConnectionDesignProperty.DisplayName As DesignDispName,"
        strSQL = strSQL & " ConnectionDesignProperty.UnitCategory as DesignUnitCat "
        strSQL = strSQL & "FROM ConnectionDisplayProperties INNER JOIN "
        ' When design properties are present, ConnectionProperty is left-joined so their rows
        ' survive without a ConnectionProperty match. Otherwise an inner join drops such rows.
        If bolDesignProp Then
            strSQL = strSQL & "((ConnectionDisplayPropertyInfo LEFT JOIN ConnectionProperty ON ConnectionDisplayPropertyInfo.PropertyID = ConnectionProperty.PropertyID) "
        Else
            strSQL = strSQL & "((ConnectionDisplayPropertyInfo INNER JOIN ConnectionProperty ON ConnectionDisplayPropertyInfo.PropertyID = ConnectionProperty.PropertyID) "
        End If
        ' Design property names and unit categories come from a left join on the same PropertyID.
        ' Where no design property exists, those columns are null.
        strSQL = strSQL & "LEFT JOIN ConnectionDesignProperty ON ConnectionDisplayPropertyInfo.PropertyID = ConnectionDesignProperty.PropertyID) "
        strSQL = strSQL & "ON ConnectionDisplayProperties.PropertyID = ConnectionDisplayPropertyInfo.DisplayPropID WHERE DisplayPropID In (" & strPropIDList

        strSQL = strSQL & ")" & " order by PropIndex"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "DisplayPropertyInfo")
    End Function

    ''' <summary>
    ''' Counts ConnectionDesignProperty rows with this internal name and leaves the conversion of
    ''' that count into the returned Boolean to GetBooleanValueUsingCommandExecuteScalar.
    ''' </summary>
    Public Function isDesignProperty(ByVal internalName As String) As Boolean
        Dim strSQL As String

        strSQL = "Select Count (*) From ConnectionDesignProperty Where InternalName = " & AddQuotes(internalName)
        Return GetBooleanValueUsingCommandExecuteScalar(strSQL)
    End Function

    Public Function GetConnetionProperty() As DataTable
        Dim strSQL As String
        Dim dtConProperty As New DataTable

        strSQL = "Select * From ConnectionProperty"
        ' The new DataTable created above is replaced by the filled result.
        dtConProperty = FillUsingAdapterAndReturnDataTable(strSQL, "ConnetionProperty")
        Return dtConProperty
    End Function

    Public Function GetUnitCategorywithInternalName() As DataTable
        Dim strSQL As String
        Dim dtConProperty As New DataTable

        strSQL = "Select UnitCategory, InternalName From ConnectionProperty "
        dtConProperty = FillUsingAdapterAndReturnDataTable(strSQL, "ConnetionProperty")
        Return dtConProperty
    End Function

    Public Function GetUnitCategorywithInternalNameForDisplayFormat(ByVal prop1 As String, ByVal prop2 As String, ByVal prop3 As String) As DataTable
        Dim strSQL As String
        Dim dtConProperty As New DataTable

        ' Each name is trimmed and its single quotes are doubled so the name stays inside its
        ' literal. A name with no matching row contributes nothing, so fewer than three rows can
        ' come back.
        strSQL = "select unitcategory ,internalname from ConnectionProperty where internalname in  ('" & prop1.Trim.Replace("'", "''") & "','" & prop2.Trim.Replace("'", "''") & "','" & prop3.Trim.Replace("'", "''") & "') "
        dtConProperty = FillUsingAdapterAndReturnDataTable(strSQL, "ConnetionProperty")
        Return dtConProperty
    End Function

    ''' <summary>
    ''' Lists each display property with its unit name in the chosen unit system, ordered by
    ''' DisplayPropID.
    ''' </summary>
    Public Function GetDisplayProperty(ByVal unittype As String) As DataTable
        Dim strSQL As String
        Dim dtPrjDet As New DataTable
        ' The SQL text is the same in both branches, so any change to the query has to be made in
        ' both to keep them aligned.
        If UseSQLLibrary Then
            strSQL = "select  table1.*, table2.unit from"
            ' table1 pairs each ConnectionDisplayPropertyInfo row with its ConnectionProperty by
            ' PropertyID through an implicit inner join.
            strSQL = strSQL & " (SELECT DisplayPropID , ConnectionDisplayPropertyInfo.PropertyID, isDesignProperty, Prefix , Suffix, ConnectionProperty.UnitCategory  , ShowUnit , PropIndex ,DisplayName "
            strSQL = strSQL & " FROM ConnectionDisplayPropertyInfo , ConnectionProperty "
            strSQL = strSQL & " where ConnectionDisplayPropertyInfo.PropertyID = ConnectionProperty.PropertyID ) As table1 "
            strSQL = strSQL & " Left  Join "
            ' table2 maps each property to a unit name through its UnitCategory, using either the
            ' imperial or the metric unit ID of that category.
            strSQL = strSQL & " (Select Unit.unit , UnitCategory.UnitCategoryID ,ConnectionProperty.PropertyID "
            strSQL = strSQL & " From ConnectionProperty, Unit, UnitCategory "
            ' unittype is a string compared to the number 1, so it is converted to a number first.
            ' "1" selects imperial units, any other number selects metric, and non-numeric text
            ' fails the conversion.
            If unittype = 1 Then
                strSQL = strSQL & " Where Unit.UnitId = Unitcategory.UnitIDImperial and "
            Else
                strSQL = strSQL & " Where Unit.UnitId = Unitcategory.UnitIDMetric and "
            End If
            strSQL = strSQL & " UnitCategory.UnitCategoryID = ConnectionProperty.UnitCategory) As table2 "
            ' The left join keeps display properties without a matching unit, with a null unit
            ' value.
            strSQL = strSQL & " on table1.PropertyID  = table2.PropertyID "
            strSQL = strSQL & " order by table1.DisplayPropID "
            Return FillUsingAdapterAndReturnDataTable(strSQL, "DisplayPropertyInfo")
        Else
            strSQL = "select  table1.*, table2.unit from"
            strSQL = strSQL & " (SELECT DisplayPropID , ConnectionDisplayPropertyInfo.PropertyID, isDesignProperty, Prefix , Suffix, ConnectionProperty.UnitCategory  , ShowUnit , PropIndex ,DisplayName "
            strSQL = strSQL & " FROM ConnectionDisplayPropertyInfo , ConnectionProperty "
            strSQL = strSQL & " where ConnectionDisplayPropertyInfo.PropertyID = ConnectionProperty.PropertyID ) As table1 "
            strSQL = strSQL & " Left  Join "
            strSQL = strSQL & " (Select Unit.unit , UnitCategory.UnitCategoryID ,ConnectionProperty.PropertyID "
            strSQL = strSQL & " From ConnectionProperty, Unit, UnitCategory "
            If unittype = 1 Then
                strSQL = strSQL & " Where Unit.UnitId = Unitcategory.UnitIDImperial and "
            Else
                strSQL = strSQL & " Where Unit.UnitId = Unitcategory.UnitIDMetric and "
            End If
            strSQL = strSQL & " UnitCategory.UnitCategoryID = ConnectionProperty.UnitCategory) As table2 "
            strSQL = strSQL & " on table1.PropertyID  = table2.PropertyID "
            strSQL = strSQL & " order by table1.DisplayPropID "
            Return FillUsingAdapterAndReturnDataTable(strSQL, "DisplayPropertyInfo")
        End If
    End Function
End Class
