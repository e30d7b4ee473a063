Option Strict Off
Option Explicit On
Imports VestLocalization
Partial Public Class ComponentData
    Implements System.IDisposable

#Region " Property Management "
#Region " Model Property Management"

    ''' <summary>
    ''' Writes one model property value for a model code by looking up the property's attributes by
    ''' InternalName and updating or inserting the matching row in the property's linked table. A
    ''' blank value removes the link instead. If the attribute lookup returns Nothing or no rows, no
    ''' SQL runs and the function ends with the Boolean default, False. UpdatePropertyValueNew
    ''' follows the same paths but takes the attribute rows from the caller and also enforces a
    ''' character limit.
    ''' </summary>
    Public Function UpdatePropertyValue(ByVal InternalName As String,
                                    ByVal modelCodeID As String, ByVal oValue As String,
                                    ByVal DataType As Integer) As Boolean


        ' Trim makes a value of only spaces count as blank, so it deletes the link rather than
        ' storing whitespace. A Nothing value throws here, before any lookup.
        If oValue.Trim = String.Empty Then
            UpdatePropertyValue = DeletePropertyLink(InternalName, modelCodeID)
            Exit Function
        End If

        ' Doubling single quotes lets the value sit inside the quoted SQL literals built below;
        ' for example it's becomes it''s. Every later branch works on this escaped text.
        oValue = oValue.Replace("'", "''")
        Dim linkedTable As String = String.Empty
        Dim internalFIeld As String = String.Empty

        ' Only the first attribute row is read. It supplies whether a master list is used, the
        ' stored data type ID, the linked table, the internal field, and the table name that
        ' doubles as the column name in the linked table.
        Dim result As DataTable = GetPropertyAttributes(InternalName)
        If Not result Is Nothing Then
            If result.Rows.Count > 0 Then
                Dim isMasterListUsed As Boolean = result.Rows(0).Item("UseMasterList")
                Dim dataTypeID As Integer = result.Rows(0).Item("PropertyDataType")
                linkedTable = result.Rows(0).Item("LinkedTableName").ToString
                internalFIeld = result.Rows(0).Item("InternalFieldName").ToString
                Dim tableName As String = result.Rows(0).Item("TableName").ToString
                Dim mendatoryItem As Boolean = result.Rows(0).Item("MandatoryItem")

                Dim strSQL As String

                ' With a master list, the text lives in the master table and the linked table
                ' holds only a foreign key column named after the table plus "ID". For example, a
                ' TableName of Color is written to column ColorID.
                If isMasterListUsed Then
                    ' The quote doubling is undone first because this call receives the raw text
                    ' rather than a SQL literal. The blank display name and zero type and limit
                    ' differ from the values the New variant passes.
                    Dim masterID As Integer = GetMasterPropertyID(tableName, internalFIeld, oValue.Replace("''", "'"), "", 0, 0)

                    Dim previousMasterID As Integer = 0
                    ' This existence check picks between UPDATE and INSERT, so each model code
                    ' keeps a single row per linked table. CInt throws if modelCodeID is not a
                    ' whole number.
                    If IsPropertyLinkedToModelCode(linkedTable, CInt(modelCodeID)) Then
                        strSQL = "Update " & linkedTable & " Set " & tableName & "ID = " & masterID & " Where ModelCodeID = " & modelCodeID
                        If TransactedCommandExicuteNonQuery(strSQL, String.Empty, 0, 0) Then
                            UpdatePropertyValue = True
                        Else
                            UpdatePropertyValue = False
                        End If
                    Else
                        ' No row exists yet for this model code, so one is created that holds only
                        ' the model code and the master ID.
                        strSQL = "Insert into " & linkedTable & "(ModelCodeID," & tableName & "ID" & ") Values(" & modelCodeID & "," & masterID & ")"
                        If TransactedCommandExicuteNonQuery(strSQL, String.Empty, 0, 0) Then
                            UpdatePropertyValue = True
                        Else
                            UpdatePropertyValue = False
                        End If
                    End If
                Else
                    ' Without a master list, the value is written directly into the bracketed
                    ' column named by TableName, using the same update-or-insert choice as above.
                    If IsPropertyLinkedToModelCode(linkedTable, CInt(modelCodeID)) Then
                        ' The Yes/No test uses the caller's DataType argument, while the numeric
                        ' and currency tests below use the dataTypeID stored in the attributes.
                        ' The two can disagree.
                        If IsYesNoProperty(DataType) Then
                            ' The localized "Yes" string is compared case-insensitively, so input
                            ' matching it in any case becomes "Yes" and anything else becomes "No"
                            ' before GetYesNoValue turns it into the column value.
                            If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                                oValue = "Yes"
                            Else
                                oValue = "No"
                            End If
                            strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & GetYesNoValue(oValue) &
                                " Where ModelCodeID = " & modelCodeID
                        ElseIf IsNumericPropertyByDataType(dataTypeID) Then
                            ' For a comma-decimal culture with the SQL library, dots are treated
                            ' as group separators and dropped, then the comma becomes the decimal
                            ' point. For example, 1.234,5 becomes 1234,5 and then 1234.5, which
                            ' NumericSqlLiteral then formats.
                            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                                oValue = oValue.Replace(".", "")
                                oValue = oValue.Replace(",", ".")
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & NumericSqlLiteral(oValue) &
                                                                " Where ModelCodeID = " & modelCodeID
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And oValue.Contains(",") Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            Else
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & NumericSqlLiteral(oValue) &
                                                                " Where ModelCodeID = " & modelCodeID
                            End If
                        ElseIf IsPropertyCurencyType(dataTypeID) Then
                            ' Currency values take the same four culture and library branches as
                            ' plain numbers, with identical text handling.
                            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                                oValue = oValue.Replace(".", "")
                                oValue = oValue.Replace(",", ".")
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & NumericSqlLiteral(oValue) &
                                                                " Where ModelCodeID = " & modelCodeID
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And oValue.Contains(",") Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            Else
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & NumericSqlLiteral(oValue) &
                                                                " Where ModelCodeID = " & modelCodeID
                            End If
                        Else
                            ' With the SQL library, the N prefix marks the literal as Unicode.
                            ' Otherwise a plain quoted literal is used.
                            If UseSQLLibrary Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = N'" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            Else
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                               "' Where ModelCodeID = " & modelCodeID
                            End If
                        End If
                        ' This call passes an empty display name and zeros, so no per-property
                        ' name or length is given to the executor, unlike UpdatePropertyValueNew.
                        If TransactedCommandExicuteNonQuery(strSQL, String.Empty, 0, 0) Then
                            UpdatePropertyValue = True
                        Else
                            UpdatePropertyValue = False
                        End If
                    Else

                        ' The insert path repeats the update path's Yes/No, numeric, currency and
                        ' text handling, but builds an INSERT of ModelCodeID plus the value
                        ' column.
                        If IsYesNoProperty(DataType) Then
                            If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                                oValue = "Yes"
                            Else
                                oValue = "No"
                            End If
                            strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID & "," &
                                        GetYesNoValue(oValue) & ")"
                        ElseIf IsNumericPropertyByDataType(dataTypeID) Then
                            ' The same separator rewrite as the update path: for example, 2.500,75
                            ' is stored as 2500.75.
                            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                                oValue = oValue.Replace(".", "")
                                oValue = oValue.Replace(",", ".")
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                        "," & NumericSqlLiteral(oValue) & ")"
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And oValue.Contains(",") Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            Else
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                        "," & NumericSqlLiteral(oValue) & ")"
                            End If

                        ElseIf IsPropertyCurencyType(dataTypeID) Then
                            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                                oValue = oValue.Replace(".", "")
                                oValue = oValue.Replace(",", ".")
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                        "," & NumericSqlLiteral(oValue) & ")"
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And oValue.Contains(",") Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            Else
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                        "," & NumericSqlLiteral(oValue) & ")"
                            End If

                        Else
                            If UseSQLLibrary Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                 ",N'" & oValue & "')"
                            Else
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            End If


                        End If

                        ' The Boolean returned by the executor becomes the function result for the
                        ' insert path.
                        If TransactedCommandExicuteNonQuery(strSQL, String.Empty, 0, 0) Then
                            UpdatePropertyValue = True
                        Else
                            UpdatePropertyValue = False
                        End If

                    End If
                End If
            Else
            End If
        Else
        End If

    End Function

    ''' <summary>
    ''' Does the same work as UpdatePropertyValue but reads the attributes from rows the caller has
    ''' already fetched (only r(0) is used), then works out a character limit. That limit, together
    ''' with displayName and DataType, is passed to GetMasterPropertyID and to the executor. A blank
    ''' value goes to DeletePropertyLinkNew with the same rows. A Nothing or empty array leaves the
    ''' result at False without touching the database.
    ''' </summary>
    Public Function UpdatePropertyValueNew(r() As DataRow, ByVal InternalName As String,
                                    ByVal modelCodeID As String, ByVal oValue As String,
                                    ByVal DataType As Integer, Optional ByRef displayName As String = "") As Boolean

        If oValue.Trim = String.Empty Then
            UpdatePropertyValueNew = DeletePropertyLinkNew(r, modelCodeID)
            Exit Function
        End If

        ' As in UpdatePropertyValue, quotes are doubled once here, and every later literal relies
        ' on it.
        oValue = oValue.Replace("'", "''")
        Dim linkedTable As String = String.Empty
        Dim internalFIeld As String = String.Empty
        If Not r Is Nothing Then
            If r.Length > 0 Then
                Dim isMasterListUsed As Boolean = r(0).Item("UseMasterList")
                Dim dataTypeID As Integer = r(0).Item("PropertyDataType")
                linkedTable = r(0).Item("LinkedTableName").ToString
                internalFIeld = r(0).Item("InternalFieldName").ToString
                Dim tableName As String = r(0).Item("TableName").ToString
                Dim mendatoryItem As Boolean = r(0).Item("MandatoryItem")

                Dim strSQL As String

                Dim maxLength As String

                ' The limit stays 0 for data types other than Text and the YesNo case below.
                Dim numOfCharsPermit As Integer = 0
                Try
                    ' For Text, the maximum column length is read from the column that actually
                    ' stores the text. With a master list, that is internalFIeld of the master
                    ' table. Otherwise it is the TableName column of the linked table. When no
                    ' length row comes back, 100 is assumed.
                    If DataType = EnumPropertyDataType.Text Then
                        Dim result2 As DataTable
                        If isMasterListUsed Then
                            result2 = GetComponentsLength(tableName, internalFIeld)
                        Else
                            result2 = GetComponentsLength(linkedTable, tableName)
                        End If

                        If Not result2 Is Nothing Then
                            If (result2.Rows.Count > 0) Then
                                maxLength = Convert.ToString(result2.Rows(0).Item("CHARACTER_MAXIMUM_LENGTH"))
                            Else
                                maxLength = "100"
                            End If
                        Else
                            maxLength = "100" 'Deafult size (* this is not a good thing)
                        End If
                        ' If the length does not parse as an integer, Convert.ToInt32 throws, and
                        ' the Catch below returns False before any SQL is run.
                        numOfCharsPermit = Convert.ToInt32(maxLength)

                    ElseIf DataType = 3 Then ' YesNo
                        numOfCharsPermit = 15
                    End If
                Catch ex As Exception
                    ' Any failure while working out the limit aborts the whole update, so nothing
                    ' is written with an unknown limit.
                    Return False
                End Try

                If isMasterListUsed Then
                    ' Unlike the older method, this passes the caller's display name, data type
                    ' and computed limit, so the master lookup can use them.
                    Dim masterID As Integer = GetMasterPropertyID(tableName, internalFIeld, oValue.Replace("''", "'"), displayName, DataType, numOfCharsPermit)

                    Dim previousMasterID As Integer = 0
                    ' Same update-or-insert choice as UpdatePropertyValue: an existing row for the
                    ' model code has its foreign key replaced, otherwise a new link row is
                    ' inserted.
                    If IsPropertyLinkedToModelCode(linkedTable, CInt(modelCodeID)) Then
                        strSQL = "Update " & linkedTable & " Set " & tableName & "ID = " & masterID & " Where ModelCodeID = " & modelCodeID
                        If TransactedCommandExicuteNonQuery(strSQL, String.Empty, 0, 0) Then
                            UpdatePropertyValueNew = True
                        Else
                            UpdatePropertyValueNew = False
                        End If
                    Else
                        strSQL = "Insert into " & linkedTable & "(ModelCodeID," & tableName & "ID" & ") Values(" & modelCodeID & "," & masterID & ")"
                        If TransactedCommandExicuteNonQuery(strSQL, String.Empty, 0, 0) Then
                            UpdatePropertyValueNew = True
                        Else
                            UpdatePropertyValueNew = False
                        End If
                    End If
                Else
                    If IsPropertyLinkedToModelCode(linkedTable, CInt(modelCodeID)) Then ' The row for the ComponentID is available in the linkedTable
                        If IsYesNoProperty(DataType) Then
                            ' The localized "Yes" string is matched case-insensitively, and
                            ' anything else is stored as "No".
                            If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                                oValue = "Yes"
                            Else
                                oValue = "No"
                            End If
                            strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & GetYesNoValue(oValue) &
                                " Where ModelCodeID = " & modelCodeID
                        ElseIf IsNumericPropertyByDataType(dataTypeID) Then
                            ' Comma culture with the SQL library: 1.234,5 becomes 1234.5 before
                            ' NumericSqlLiteral is applied.
                            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                                oValue = oValue.Replace(".", "")
                                oValue = oValue.Replace(",", ".")
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & NumericSqlLiteral(oValue) &
                                                                " Where ModelCodeID = " & modelCodeID
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                ' Comma culture without the SQL library, or a dot culture with a
                                ' comma in the value, sends the text as a quoted string and leaves
                                ' conversion to the database.
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And oValue.Contains(",") Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            Else
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & NumericSqlLiteral(oValue) &
                                                                " Where ModelCodeID = " & modelCodeID
                            End If
                        ElseIf IsPropertyCurencyType(dataTypeID) Then
                            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                                oValue = oValue.Replace(".", "")
                                oValue = oValue.Replace(",", ".")
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & NumericSqlLiteral(oValue) &
                                                                " Where ModelCodeID = " & modelCodeID
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And oValue.Contains(",") Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            Else
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = " & NumericSqlLiteral(oValue) &
                                                                " Where ModelCodeID = " & modelCodeID
                            End If
                        Else
                            ' Text goes in as an N-prefixed Unicode literal when the SQL library
                            ' is used, otherwise as a plain quoted literal.
                            If UseSQLLibrary Then
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = N'" & oValue &
                                                                "' Where ModelCodeID = " & modelCodeID
                            Else
                                strSQL = "Update " & linkedTable & " Set [" & tableName & "] = '" & oValue &
                                                               "' Where ModelCodeID = " & modelCodeID
                            End If

                        End If
                        ' displayName, DataType and numOfCharsPermit reach the executor here,
                        ' which the older method does not supply.
                        If TransactedCommandExicuteNonQuery(strSQL, displayName, DataType, numOfCharsPermit) Then
                            UpdatePropertyValueNew = True
                        Else
                            UpdatePropertyValueNew = False
                        End If
                    Else

                        ' The insert branch mirrors the update branch's type handling, but creates
                        ' the row with ModelCodeID and the value column.
                        If IsYesNoProperty(DataType) Then
                            If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                                oValue = "Yes"
                            Else
                                oValue = "No"
                            End If
                            strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID & "," &
                                        GetYesNoValue(oValue) & ")"
                        ElseIf IsNumericPropertyByDataType(dataTypeID) Then
                            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                                oValue = oValue.Replace(".", "")
                                oValue = oValue.Replace(",", ".")
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                        "," & NumericSqlLiteral(oValue) & ")"
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And oValue.Contains(",") Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            Else
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                        "," & NumericSqlLiteral(oValue) & ")"
                            End If

                        ElseIf IsPropertyCurencyType(dataTypeID) Then
                            If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                                oValue = oValue.Replace(".", "")
                                oValue = oValue.Replace(",", ".")
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                        "," & NumericSqlLiteral(oValue) & ")"
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And oValue.Contains(",") Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            Else
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                        "," & NumericSqlLiteral(oValue) & ")"
                            End If

                        Else
                            If UseSQLLibrary Then
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                ",N'" & oValue & "')"
                            Else
                                strSQL = "Insert into " & linkedTable & "(ModelCodeID,[" & tableName & "]) Values(" & modelCodeID &
                                                                  ",'" & oValue & "')"
                            End If


                        End If

                        ' The Boolean returned by the executor becomes the result for the insert
                        ' path.
                        If TransactedCommandExicuteNonQuery(strSQL, displayName, DataType, numOfCharsPermit) Then
                            UpdatePropertyValueNew = True
                        Else
                            UpdatePropertyValueNew = False
                        End If

                    End If
                End If
            Else
            End If
        Else
        End If
    End Function

    ''' <summary>
    ''' Only changes text in a dot-decimal culture, when the value has commas but no dot. If the
    ''' comma groups fit IsValidNumberGrouping, the text is taken as grouped digits and returned
    ''' unchanged. Otherwise ConvertToDotDecimal treats the comma as a decimal point. For example,
    ''' 12,5 fails the grouping check and becomes 12.5, while 1,234 passes and stays 1,234. Comma
    ''' cultures and any exception return the input as given.
    ''' </summary>
    Private Function ConvertCommaDecimalToDot(ByVal oValue As String) As String
        Try
            Dim decimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

            If decimalSeparator = "." Then
                If oValue.Contains(",") AndAlso Not oValue.Contains(".") Then
                    Dim parts As String() = oValue.Split(","c)

                    If parts.Length > 1 Then
                        If IsValidNumberGrouping(parts) Then
                            Return oValue
                        Else
                            Return ConvertToDotDecimal(oValue)
                        End If
                    End If
                End If
            End If
        Catch
            Return oValue
        End Try

        Return oValue
    End Function

    ''' <summary>
    ''' Accepts groups where the last part has three characters, every part between the first and
    ''' last has exactly two, and the first has one to three. For example, 1,23,45,678 passes. In
    ''' 1,234,567 the middle part 234 has three characters, so it returns False. Only lengths are
    ''' checked, not whether the characters are digits.
    ''' </summary>
    Private Function IsValidNumberGrouping(parts As String()) As Boolean
        Try
            If parts(parts.Length - 1).Length <> 3 Then
                Return False
            End If

            ' The loop walks from the second-to-last part down to index 1. For a two-part value
            ' such as 1,234 it does not run at all.
            For i As Integer = parts.Length - 2 To 1 Step -1
                If parts(i).Length <> 2 Then
                    Return False
                End If
            Next

            Return parts(0).Length >= 1 AndAlso parts(0).Length <= 3
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Replaces every comma with a dot and parses the result with the invariant culture. On success
    ''' it returns the invariant text of the parsed decimal, which keeps trailing zeros, so 12,50
    ''' becomes 12.50. Text that does not parse is returned unchanged. For example, 1,234,567
    ''' becomes 1.234.567, which fails to parse because it has two decimal points.
    ''' </summary>
    Private Function ConvertToDotDecimal(value As String) As String
        Try
            Dim cleaned As String = value.Replace(","c, "."c)
            Dim parsed As Decimal

            If Decimal.TryParse(cleaned, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, parsed) Then
                Return parsed.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
        Catch
        End Try

        Return value
    End Function


    ''' <summary>
    ''' Rewrites the editable attributes of the DesignProperties row whose InternalName matches. The
    ''' data type and unit category names are first turned into IDs through mvarHyDrawGenData.
    ''' DisplayName and ModelPropertyID are only set when their inputs are non-blank. Every fragment
    ''' ends with a comma except PropertyDataType, which is always last, so the SET list stays valid
    ''' whichever optional parts are left out. The result is the executor's Boolean.
    ''' </summary>
    Public Function UpdateDesignPropertyAttributes(ByVal internalName As String, ByVal displayName As String,
                                                   ByVal isVisible As Boolean, ByVal dataType As String,
                                                   ByVal unitCategory As String, ByVal ModelProperty As String, ByVal SearchOperator As String,
                                                   ByVal searchLimit As Double, ByRef strMsg As String) As Boolean
        Dim dataTypeID As Integer = mvarHyDrawGenData.GetPropDataTypeID(dataType)
        Dim unitCategoryID As Integer = mvarHyDrawGenData.GetUnitCategoryID(unitCategory)
        Dim strSql As String = "Update DesignProperties Set "
        If displayName <> String.Empty Then
            strSql = strSql & "DisplayName = '" & Replace(displayName, "'", "''") & "' ,"
        End If
        strSql = strSql & " DisplayProperty = " & GetBooleanValue(isVisible) & " ,"

        If ModelProperty.Trim <> String.Empty Then
            ' The model property name is resolved to its ID through GetPropertyID before being
            ' written.
            Dim ModelPropertyID As Integer = GetPropertyID(ModelProperty)
            strSql = strSql & " ModelPropertyID = " & ModelPropertyID & " ,"

        End If
        ' The invariant culture keeps a dot decimal point, so 2.5 is written as 2.5 and not 2,5. A
        ' comma would split the value into a separate SET item.
        strSql = strSql & " SearchLimit = " & searchLimit.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ,"
        strSql = strSql & " SearchOperator = '" & Replace(SearchOperator, "'", "''") & "' ,"
        strSql = strSql & " UnitCategory = " & unitCategoryID & " ,"
        strSql = strSql & " PropertyDataType = " & dataTypeID
        strSql = strSql & " Where InternalName = '" & Replace(internalName, "'", "''") & "'"

        Return TransactedCommandExicuteNonQuery(strSql, String.Empty, 0, 0)
    End Function

    ''' <summary>
    ''' Changes only DisplayName on the matching DesignProperties row. Both the name and the key
    ''' have their single quotes doubled.
    ''' </summary>
    Public Function UpdateDesignPropertyDisplayName(ByVal internalName As String, ByVal displayName As String) As Boolean
        Dim strSql As String = "Update DesignProperties Set "
        If displayName <> String.Empty Then
            strSql = strSql & "DisplayName = '" & Replace(displayName, "'", "''") & "' "
        End If
        strSql = strSql & " Where InternalName = '" & Replace(internalName, "'", "''") & "'"
        Return TransactedCommandExicuteNonQuery(strSql, String.Empty, 0, 0)
    End Function

    ''' <summary>
    ''' With no As clause, this returns the executor's Boolean as an Object. The display name is
    ''' formatted by AddQuotes, while the key is quote-doubled inline.
    ''' </summary>
    Public Function UpdateDisplayProperty(ByVal Name As String, ByVal internalName As String)
        Dim strSql As String = "Update DisplayProperties Set DisplayName =" & AddQuotes(Name) & " where InternalName = '" & Replace(internalName, "'", "''") & "'"
        Return TransactedCommandExicuteNonQuery(strSql, String.Empty, 0, 0)
    End Function

    ''' <summary>
    ''' The same single-column rename as UpdateDesignPropertyDisplayName, applied to the Properties
    ''' table.
    ''' </summary>
    Public Function UpdateModelPropertyDisplayName(ByVal internalName As String, ByVal displayName As String) As Boolean
        Dim strSql As String = "Update Properties Set "
        If displayName <> String.Empty Then
            strSql = strSql & "DisplayName = '" & Replace(displayName, "'", "''") & "' "
        End If
        strSql = strSql & " Where InternalName = '" & Replace(internalName, "'", "''") & "'"
        Return TransactedCommandExicuteNonQuery(strSql, String.Empty, 0, 0)
    End Function

    ''' <summary>
    ''' Rewrites the attributes of the Properties row for internalName. fieldName is stored as
    ''' ExternalFieldName, the three flags go through GetBooleanValue, and the type and unit names
    ''' are mapped to IDs first. PropertyDataType is always the last SET item, so the optional
    ''' DisplayName fragment's trailing comma stays valid.
    ''' </summary>
    Public Function UpdateModelPropertyAttribute(ByVal internalName As String, ByVal displayName As String,
                                                   ByVal isVisible As Boolean, ByVal fieldName As String, ByVal isUserData As Boolean, ByVal dataType As String,
                                                   ByVal unitCategory As String, ByVal UseMasterList As Boolean) As Boolean
        Dim dataTypeID As Integer = mvarHyDrawGenData.GetPropDataTypeID(dataType)
        Dim unitCategoryID As Integer = mvarHyDrawGenData.GetUnitCategoryID(unitCategory)
        Dim strSql As String = "Update Properties Set "
        If displayName <> String.Empty Then
            strSql = strSql & "DisplayName = '" & Replace(displayName, "'", "''") & "' ,"
        End If
        strSql = strSql & " DisplayProperty = " & GetBooleanValue(isVisible) & " ,"
        strSql = strSql & " userData = " & GetBooleanValue(isUserData) & " ,"
        strSql = strSql & " UseMasterList = " & GetBooleanValue(UseMasterList) & " ,"
        strSql = strSql & " ExternalFieldName = '" & Replace(fieldName, "'", "''") & "',"
        strSql = strSql & " UnitCategory = " & unitCategoryID & " ,"
        strSql = strSql & " PropertyDataType = " & dataTypeID
        strSql = strSql & " Where InternalName = '" & Replace(internalName, "'", "''") & "'"
        Return TransactedCommandExicuteNonQuery(strSql, String.Empty, 0, 0)
    End Function

    Public Sub UpdateComponentApplicationID(ByVal modelCodeID As Integer, ByVal AppID As Integer)
        ' The executor's result is discarded, so callers of this Sub get no success or failure
        ' signal. The same holds for the other Update Subs below.
        TransactedCommandExicuteNonQuery("Update Components Set ApplicationID=" & AppID & " Where ModelCodeID = " & modelCodeID, String.Empty, 0, 0)


    End Sub

    Public Sub UpdateComponentCompType(ByVal modelCodeID As Integer, ByVal compTypeID As Integer)
        TransactedCommandExicuteNonQuery("Update Components Set ComponentTypeID=" & compTypeID & " Where ModelCodeID = " & modelCodeID, String.Empty, 0, 0)

    End Sub

    Public Sub UpdateModelPropertySortKey(ByVal compTypeID As Integer, ByVal PropertyID As Integer, ByVal sortKey As Integer)
        ' A sort key belongs to a component type and property pair, so both IDs are needed to pick
        ' the row.
        TransactedCommandExicuteNonQuery("Update ComponentProperties Set SortKey=" & sortKey & " Where ComponentTypeID =" & compTypeID & " and PropertyID = " & PropertyID, String.Empty, 0, 0)

    End Sub

    Public Sub UpdateDesignPropertySortKey(ByVal compTypeID As Integer, ByVal PropertyID As Integer, ByVal sortKey As Integer)
        ' The same pairing of component type and property applies to design properties, in
        ' ComponentDesignProperties.
        TransactedCommandExicuteNonQuery("Update ComponentDesignProperties Set SortKey=" & sortKey & " Where ComponentTypeID =" & compTypeID & " and PropertyID = " & PropertyID, String.Empty, 0, 0)

    End Sub

#End Region
#End Region

#Region "Document Management"
    ''' <summary>
    ''' Renames or re-files a document by matching its old file name. The description, main folder
    ''' and subfolder are first resolved to IDs through the Insert helpers. The main folder must be
    ''' resolved first, because the subfolder ID depends on it. Every Document row with the old name
    ''' receives the new name, description ID and subfolder ID.
    ''' </summary>
    Public Function UpdateDocument(ByVal oldFileName As String, ByVal FileName As String, ByVal description As String, ByVal subFolder As String, ByVal mainFolder As String, ByVal isWebFolder As Boolean) As Boolean
        FileName = FileName.Replace("'", "''")
        Dim descID As Integer = InsertDocsDescription(description)
        Dim subFolderID As Integer
        Dim mainFolderID As Integer = InsertDocsMainFolder(mainFolder, isWebFolder)
        subFolderID = InsertDocsSubFolder(subFolder, mainFolderID)

        Dim strSql As String = "Update Document Set FileName ='" & FileName & "',DescriptionID =" & descID & ",SubFolderId =" & subFolderID & " where FileName ='" & Replace(oldFileName, "'", "''") & "'"
        Return TransactedCommandExicuteNonQuery(strSql, String.Empty, 0, 0)
    End Function

    Public Function UpdateDocType(ByVal oldFolderPath As String, ByVal isWebFolder As Boolean) As Boolean
        ' The lookup acts as an existence check: only a positive ID leads to an update. Any other
        ' value returns False without running SQL.
        Dim documentID As Integer = GetDocsMainFolderID(oldFolderPath)
        If documentID > 0 Then
            ' The row is matched by its folder path rather than by the ID just found, and the
            ' path's quotes are doubled for the literal.
            Dim strSql As String = "Update DocumentMainFolders Set IsWebFolder = " & GetBooleanValue(isWebFolder) & " where FolderPath ='" & Replace(oldFolderPath, "'", "''") & "'"
            Return TransactedCommandExicuteNonQuery(strSql, String.Empty, 0, 0)
        Else
            Return False
        End If
    End Function

#End Region

End Class
