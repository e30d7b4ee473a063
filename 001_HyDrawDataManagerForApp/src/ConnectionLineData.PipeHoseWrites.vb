' Adds, updates and looks up pipe, tube and hose rows in the PipesNTubes table, and stores each
' line's extra properties in one table per property. Every SQL statement is built as text. Each
' numeric value goes through the same four-way choice, driven by the current culture's decimal
' separator and the shared UseSQLLibrary flag, so input typed with a comma or a period reaches the
' database in a form it accepts. Type and material names are first resolved to IDs by lookup
' helpers. Writes run through TransactedCommandExicuteNonQuery and lookups through
' GetIntegerValueUsingCommandExecuteScalar.
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Data.OleDb
Imports VestLocalization

Partial Public Class ConnectionLineData
    Implements IDisposable

#Region "Variables"
#End Region

    ''' <summary>
    ''' Inserts a pipe or tube row from its four mandatory fields and returns the result of the
    ''' transacted command.
    ''' </summary>
    Public Function AddPipeOrTubeMandatory(ByVal LineType As String, ByVal Material As String, ByVal RatedPressure As String, ByVal NominalSize As String)
        ' MaterialID stays as the string GetPTMaterialID returns and is placed in the SQL
        ' unquoted.
        Dim MaterialID As String = GetPTMaterialID(Material)
        Dim LineTypeID As Integer = GetLineTypeID(LineType)
        Dim stSQL As String = String.Empty
        ' There are four cases. A comma culture with the SQL library gets a period decimal. A
        ' comma culture without it gets a comma decimal, with empty input stored as Null. A period
        ' culture with a comma in the value gets the text as it is. Everything else gets a plain
        ' number, or quoted text when it does not parse.
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            ' Example: "2,5" becomes "2.5", which NumericSqlLiteral writes as the bare literal 2.5
            ' regardless of the local comma.
            RatedPressure = RatedPressure.Replace(",", ".")
            stSQL = "Insert into PipesNTubes(LineTypeID,MaterialID,RatedPressure,NominalSize) values (" & LineTypeID & "," & MaterialID & "," & NumericSqlLiteral(RatedPressure) & "," & AddQuotes(NominalSize) & ")"
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            ' Normalises to the local comma so that CDbl, which parses with the current culture,
            ' reads both "2.5" and "2,5" as 2.5.
            RatedPressure = RatedPressure.Replace(".", ",")
            If RatedPressure <> "" Then
                ' The parsed Double is turned back into text by the concatenation in the current
                ' culture and then quoted, so 2.5 is written as '2,5'. Text that is not a number
                ' makes CDbl throw before any SQL runs.
                stSQL = "Insert into PipesNTubes(LineTypeID,MaterialID,RatedPressure,NominalSize) values (" & LineTypeID & "," & MaterialID & ",'" & CDbl(RatedPressure) & "'," & AddQuotes(NominalSize) & ")"
            Else
                ' Empty input stores Null here instead of reaching CDbl.
                stSQL = "Insert into PipesNTubes(LineTypeID,MaterialID,RatedPressure,NominalSize) values (" & LineTypeID & "," & MaterialID & ",Null," & AddQuotes(NominalSize) & ")"
            End If
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And RatedPressure.Contains(",") Then
            ' Under a period culture, a value such as "1,5" is stored as it was typed, as quoted
            ' text with its single quotes doubled, instead of being parsed.
            stSQL = "Insert into PipesNTubes(LineTypeID,MaterialID,RatedPressure,NominalSize) values (" & LineTypeID & "," & MaterialID & ",'" & RatedPressure.Replace("'", "''") & "'," & AddQuotes(NominalSize) & ")"
        Else
            ' Here "2.5" is written as 2.5. Text that does not parse, including empty text, falls
            ' back to a quoted string, so this path never writes Null.
            stSQL = "Insert into PipesNTubes(LineTypeID,MaterialID,RatedPressure,NominalSize) values (" & LineTypeID & "," & MaterialID & "," & NumericSqlLiteral(RatedPressure) & "," & AddQuotes(NominalSize) & ")"
        End If
        Return TransactedCommandExicuteNonQuery(stSQL)
    End Function

    ''' <summary>
    ''' Hose counterpart of AddPipeOrTubeMandatory with the same four cases. Hoses share the
    ''' PipesNTubes table, but this insert names no MaterialID column.
    ''' </summary>
    Public Function AddHoseMandatory(ByVal LineType As String, ByVal RatedPressure As String, ByVal NominalSize As String)
        Dim LineTypeID As Integer = GetLineTypeID(LineType)
        Dim stSQL As String = String.Empty
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            RatedPressure = RatedPressure.Replace(",", ".")
            stSQL = "Insert into PipesNTubes(LineTypeID,RatedPressure,NominalSize) values (" & LineTypeID & "," & NumericSqlLiteral(RatedPressure) & "," & AddQuotes(NominalSize) & ")"
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            RatedPressure = RatedPressure.Replace(".", ",")
            If RatedPressure <> "" Then
                stSQL = "Insert into PipesNTubes(LineTypeID,RatedPressure,NominalSize) values (" & LineTypeID & ",'" & CDbl(RatedPressure) & "'," & AddQuotes(NominalSize) & ")"
            Else
                stSQL = "Insert into PipesNTubes(LineTypeID,RatedPressure,NominalSize) values (" & LineTypeID & ",Null," & AddQuotes(NominalSize) & ")"
            End If
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And RatedPressure.Contains(",") Then
            stSQL = "Insert into PipesNTubes(LineTypeID,RatedPressure,NominalSize) values (" & LineTypeID & ",'" & RatedPressure.Replace("'", "''") & "'," & AddQuotes(NominalSize) & ")"
        Else
            stSQL = "Insert into PipesNTubes(LineTypeID,RatedPressure,NominalSize) values (" & LineTypeID & "," & NumericSqlLiteral(RatedPressure) & "," & AddQuotes(NominalSize) & ")"
        End If
        Return TransactedCommandExicuteNonQuery(stSQL)
    End Function

    ''' <summary>
    ''' Finds the LineID of a pipe or tube by matching type, material, size and pressure.
    ''' NominalSize comes before RatedPressure in this signature, the reverse of the insert methods.
    ''' In each case the pressure is compared in the same form that the insert of that case writes.
    ''' </summary>
    Public Function GetPipeOrTubeLineIDMandatory(ByVal LineType As String, ByVal Material As String, ByVal NominalSize As String, ByVal RatedPressure As String)
        Dim MaterialID As String = GetPTMaterialID(Material)
        Dim LineTypeID As Integer = GetLineTypeID(LineType)
        Dim stSQL As String = String.Empty
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            RatedPressure = RatedPressure.Replace(",", ".")
            stSQL = "Select LineID From PipesNTubes where LineTypeID =" & LineTypeID & " and MaterialID =" & MaterialID & " and NominalSize =" & AddQuotes(NominalSize) & " and RatedPressure =" & NumericSqlLiteral(RatedPressure) & ""
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            RatedPressure = RatedPressure.Replace(".", ",")
            ' The query converts the stored value to text with CStr and compares it with the
            ' local-comma string, such as '2,5'. Unlike the insert, empty input is not turned into
            ' Null here.
            stSQL = "Select LineID From PipesNTubes where LineTypeID =" & LineTypeID & " and MaterialID =" & MaterialID & " and NominalSize =" & AddQuotes(NominalSize) & " and CStr(RatedPressure) = '" & RatedPressure.Replace("'", "''") & "' "
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And RatedPressure.Contains(",") Then
            ' The comma-bearing value is compared as quoted text, mirroring how the matching
            ' insert stored it.
            stSQL = "Select LineID From PipesNTubes where LineTypeID =" & LineTypeID & " and MaterialID =" & MaterialID & " and NominalSize =" & AddQuotes(NominalSize) & " and RatedPressure ='" & RatedPressure.Replace("'", "''") & "'"
        Else
            stSQL = "Select LineID From PipesNTubes where LineTypeID =" & LineTypeID & " and MaterialID =" & MaterialID & " and NominalSize =" & AddQuotes(NominalSize) & " and RatedPressure =" & NumericSqlLiteral(RatedPressure) & ""
        End If
        Return GetIntegerValueUsingCommandExecuteScalar(stSQL)
    End Function


    ''' <summary>
    ''' Hose counterpart of GetPipeOrTubeLineIDMandatory. Material is not part of the match, and the
    ''' arguments again take size before pressure.
    ''' </summary>
    Public Function GetHoseLineIDMandatory(ByVal LineType As String, ByVal NominalSize As String, ByVal RatedPressure As String)
        Dim LineTypeID As Integer = GetLineTypeID(LineType)
        Dim stSQL As String = String.Empty
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            RatedPressure = RatedPressure.Replace(",", ".")
            stSQL = "Select LineID From PipesNTubes where LineTypeID =" & LineTypeID & " and NominalSize =" & AddQuotes(NominalSize) & " and RatedPressure =" & NumericSqlLiteral(RatedPressure) & ""
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            RatedPressure = RatedPressure.Replace(".", ",")
            stSQL = "Select LineID From PipesNTubes where LineTypeID =" & LineTypeID & " and NominalSize =" & AddQuotes(NominalSize) & " and CStr(RatedPressure) ='" & RatedPressure.Replace("'", "''") & "'"
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And RatedPressure.Contains(",") Then
            stSQL = "Select LineID From PipesNTubes where LineTypeID =" & LineTypeID & " and NominalSize =" & AddQuotes(NominalSize) & " and RatedPressure ='" & RatedPressure.Replace("'", "''") & "'"
        Else
            stSQL = "Select LineID From PipesNTubes where LineTypeID =" & LineTypeID & " and NominalSize =" & AddQuotes(NominalSize) & " and RatedPressure =" & NumericSqlLiteral(RatedPressure) & ""
        End If
        Return GetIntegerValueUsingCommandExecuteScalar(stSQL)
    End Function


    ''' <summary>
    ''' Stores one optional property value for a line. Each property has its own two-column table,
    ''' named TableName followed by the internal name, that holds LineID and the value. When that
    ''' table does not exist yet, it is created with a column type that fits the property's kind,
    ''' and the row is inserted afterwards.
    ''' </summary>
    Public Function AddPipeOrTubeOtherProperties(ByVal LineID As Integer, ByVal Value As String, ByVal PropInternalName As String)

        Dim stSQL As String
        ' The table's existence decides between inserting straight away and creating the table
        ' first.
        If CheckIfTableExists("TableName" & PropInternalName) Then
            If IsNumericProperty(PropInternalName) Then
                ' Numeric property values go through the same four cases as RatedPressure.
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                    Value = Value.Replace(",", ".")
                    stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & NumericSqlLiteral(Value) & ")"
                ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                    Value = Value.Replace(".", ",")
                    If Value <> "" Then
                        stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & CDbl(Value) & "')"
                    Else
                        stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",Null)"
                    End If
                ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And Value.Contains(",") Then
                    stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & (Value.Replace("'", "''")) & "')"
                Else
                    stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & NumericSqlLiteral(Value) & ")"
                End If
            ElseIf IsYesNoProperty(PropInternalName) Then
                ' Yes/No input is compared, trimmed and without regard to case, with the localised
                ' word for Yes from the resource manager. Anything else, including empty text, is
                ' stored as No.
                If oResManager.GetString("Yes").ToUpperInvariant = Value.Trim.ToUpperInvariant Then
                    Value = "Yes"
                Else
                    Value = "No"
                End If
                ' Yes or No is written as a bare keyword, not a quoted string.
                stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & Value & ")"
            Else
                ' Every other property kind is stored as quoted text with single quotes doubled.
                stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & Value.Replace("'", "''") & "')"
            End If
            Return TransactedCommandExicuteNonQuery(stSQL)
        Else
            If IsNumericProperty(PropInternalName) Then
                ' The CREATE TABLE has to run before the insert below so that the insert has a
                ' target. GetDataType supplies the column type names for Number and DOUBLE.
                stSQL = "CREATE TABLE TableName" & PropInternalName & "(LineID " & GetDataType("Number") & "," & PropInternalName & " " & GetDataType("DOUBLE") & ")"
                TransactedCommandExicuteNonQuery(stSQL)
                If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
                    Value = Value.Replace(",", ".")
                    stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & NumericSqlLiteral(Value) & ")"
                ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                    Value = Value.Replace(".", ",")
                    If Value <> "" Then
                        stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & CDbl(Value) & "')"
                    Else
                        stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",Null)"
                    End If

                ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And Value.Contains(",") Then
                    stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & (Value.Replace("'", "''")) & "')"
                Else
                    stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & NumericSqlLiteral(Value) & ")"
                End If
            ElseIf IsYesNoProperty(PropInternalName) Then
                If oResManager.GetString("Yes").ToUpperInvariant = Value.Trim.ToUpperInvariant Then
                    Value = "Yes"
                Else
                    Value = "No"
                End If
                ' Yes/No properties get a column of the LOGICAL type, created before the insert
                ' for the same reason.
                stSQL = "CREATE TABLE TableName" & PropInternalName & "(LineID " & GetDataType("Number") & "," & PropInternalName & " " & GetDataType("LOGICAL") & ")"
                TransactedCommandExicuteNonQuery(stSQL)
                stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & Value & ")"
            Else
                ' Properties of any other kind get a TEXT(100) value column.
                stSQL = "CREATE TABLE TableName" & PropInternalName & "(LineID " & GetDataType("Number") & "," & PropInternalName & " " & GetDataType("TEXT(100)") & ")"
                TransactedCommandExicuteNonQuery(stSQL)
                stSQL = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & Value.Replace("'", "''") & "')"
            End If
            ' Only the insert's result is returned; the result of the CREATE TABLE is not used.
            Return TransactedCommandExicuteNonQuery(stSQL)
        End If
    End Function

    ''' <summary>
    ''' Resolves the property's data type ID, asks the general data object for that type's name and
    ''' compares the name with Number, ignoring case.
    ''' </summary>
    Public Function IsNumericProperty(ByVal InternalName As String) As Boolean
        Dim DataTypeName As String = "Number"
        Dim DataType As Integer = GetPropertyDataTypeID(InternalName)
        If mvarHyDrawGenData.GetPropertyTypeByID(DataType).ToLower = DataTypeName.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same lookup as IsNumericProperty, matched against Yes/No.
    ''' </summary>
    Public Function IsYesNoProperty(ByVal InternalName As String) As Boolean
        Dim DataTypeName As String = "Yes/No"
        Dim DataType As Integer = GetPropertyDataTypeID(InternalName)
        If mvarHyDrawGenData.GetPropertyTypeByID(DataType).ToLower = DataTypeName.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Overwrites all four mandatory fields of the row with the given LineID. Each case builds only
    ''' the SET list.
    ''' </summary>
    Public Function UpdatePipeOrTubeMandatory(ByVal LineID As Integer, ByVal LineType As String, ByVal Material As String, ByVal RatedPressure As String, ByVal NominalSize As String)
        Dim MaterialID As String = GetPTMaterialID(Material)
        Dim LineTypeID As Integer = GetLineTypeID(LineType)
        Dim stSQL As String = String.Empty
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            RatedPressure = RatedPressure.Replace(",", ".")
            stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",MaterialID = " & MaterialID & ",RatedPressure =" & NumericSqlLiteral(RatedPressure) & ",NominalSize =" & AddQuotes(NominalSize) & ""
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            RatedPressure = RatedPressure.Replace(".", ",")
            If RatedPressure <> "" Then
                stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",MaterialID = " & MaterialID & ",RatedPressure ='" & CDbl(RatedPressure) & "',NominalSize =" & AddQuotes(NominalSize) & ""
            Else
                ' On this path empty pressure clears the stored value to Null.
                stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",MaterialID = " & MaterialID & ",RatedPressure =Null,NominalSize =" & AddQuotes(NominalSize) & ""
            End If
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And RatedPressure.Contains(",") Then
            stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",MaterialID = " & MaterialID & ",RatedPressure ='" & RatedPressure.Replace("'", "''") & "',NominalSize =" & AddQuotes(NominalSize) & ""
        Else
            stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",MaterialID = " & MaterialID & ",RatedPressure =" & NumericSqlLiteral(RatedPressure) & ",NominalSize =" & AddQuotes(NominalSize) & ""
        End If
        ' The WHERE clause is appended once, after the four cases, so that every case updates only
        ' this one row and not the whole table.
        stSQL = stSQL & " where LineID = " & LineID
        Return TransactedCommandExicuteNonQuery(stSQL)
    End Function
    ''' <summary>
    ''' Hose version of the update: it sets type, pressure and size and leaves MaterialID as it was.
    ''' </summary>
    Public Function UpdateHoseMandatory(ByVal LineID As Integer, ByVal LineType As String, ByVal RatedPressure As String, ByVal NominalSize As String)
        Dim LineTypeID As Integer = GetLineTypeID(LineType)
        Dim stSQL As String = String.Empty
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            RatedPressure = RatedPressure.Replace(",", ".")
            stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",RatedPressure =" & NumericSqlLiteral(RatedPressure) & ",NominalSize =" & AddQuotes(NominalSize) & ""
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            RatedPressure = RatedPressure.Replace(".", ",")
            If RatedPressure <> "" Then
                stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",RatedPressure ='" & CDbl(RatedPressure) & "',NominalSize =" & AddQuotes(NominalSize) & ""
            Else
                ' Empty pressure becomes Null here, as in the hose insert.
                stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",RatedPressure =Null,NominalSize =" & AddQuotes(NominalSize) & ""
            End If
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And RatedPressure.Contains(",") Then
            stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",RatedPressure ='" & RatedPressure.Replace("'", "''") & "',NominalSize =" & AddQuotes(NominalSize) & ""
        Else
            stSQL = "Update PipesNTubes set LineTypeID = " & LineTypeID & ",RatedPressure =" & NumericSqlLiteral(RatedPressure) & ",NominalSize =" & AddQuotes(NominalSize) & ""
        End If
        stSQL = stSQL & " where LineID = " & LineID
        Return TransactedCommandExicuteNonQuery(stSQL)
    End Function

    ''' <summary>
    ''' Turns text into a SQL number literal that does not depend on the culture. Parsing uses the
    ''' invariant culture with Float style, so only a period counts as a decimal point and no
    ''' thousands separator is accepted. A parsed value is written back with the round-trip format
    ''' "R": "2.5" gives 2.5 and "1e3" gives 1000. Text that does not parse, such as "1,5", "" or
    ''' Nothing, becomes a quoted string with single quotes doubled, for example '1,5' or ''.
    ''' </summary>
    Private Shared Function NumericSqlLiteral(ByVal Value As String) As String
        Dim Number As Double
        If Double.TryParse(Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Number) Then
            Return Number.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "'" & If(Value, String.Empty).Replace("'", "''") & "'"
    End Function

End Class
