Option Strict Off
Option Explicit On

Imports HyDrawSystem

Imports VestLocalization
Partial Public Class ComponentData
    Implements IDisposable


    ''' <summary>
    ''' Writes component model data back to the library database by building SQL text and handing it
    ''' to TransactedCommandExicuteNonQuery, and most methods here end in one such call. Text values
    ''' have their apostrophes doubled before they are placed between quotes, and when
    ''' MiscFunctions.UseSQLLibrary is set, text literals get the N prefix that marks a Unicode
    ''' string in SQL Server. The mandatory-property, application and object-class methods set
    ''' columns of the Components table directly. Ordinary properties go through UpdatePropertyValue
    ''' or UpdatePropertyValueNew, which either link a master-list ID or store the value in a linked
    ''' table row, updating that row when the model already has one and inserting it otherwise.
    ''' Numeric and currency input is reshaped for the current culture's decimal separator, and
    ''' NumericSqlLiteral decides whether it is written bare or quoted, while an empty value deletes
    ''' the property link instead of writing anything.
    ''' </summary>
    Public Function UpdateMandatoryProperty(ByVal PropertyInternalName As String, ByVal modelCodeID As String, ByVal oValue As String, ByRef oSQL As String, Optional ByRef displayName As String = "", _
                                     Optional ByVal datatype As Integer = 0, Optional ByVal maxValue As Integer = 0) As Boolean
        Dim oPropertySQL As String = String.Empty
        ' Only set in the Manufacturer branch, where the name is swapped for its master-table ID.
        Dim oManufacturerlID As Integer


        'TO REPLACE CHARACTER ' WITH '' TO AVOID SQL ERROR
        oValue = oValue.Replace("'", "''")


        ' The limit is checked against the length as typed, with the doubled apostrophes undone,
        ' so "O'Brien" counts as 7 characters and not 8. Number and Yes/No types are exempt.
        ' Because maxValue defaults to 0, a caller that omits it has every non-empty text value
        ' rejected.
        If oValue.Replace("''", "'").Length > maxValue AndAlso datatype <> EnumPropertyDataType.Number AndAlso datatype <> EnumPropertyDataType.YesNo Then

            ' Builds the message from three localized resource strings around displayName and
            ' maxValue, and returns False with oSQL left unchanged, so nothing from this property
            ' reaches the statement.
            MsgBox(oResManager.GetString("TextLengthOf") & displayName & oResManager.GetString("ExceedsTheCharacterLimitOf") & maxValue & oResManager.GetString("Characters"), MsgBoxStyle.OkOnly, oResManager.GetString("SaveToLibrary"))
            Return False
        End If


        ' ToUpper makes the match on the internal name case-insensitive, so "ModelCode" and
        ' "MODELCODE" both take this branch.
        If PropertyInternalName.ToUpper = "MODELCODE" Then
            If MiscFunctions.UseSQLLibrary = True Then
                ' The N prefix is used only with the SQL library, where it marks the literal as
                ' Unicode. Other back ends get a plain quoted literal.
                oPropertySQL = "ModelCode =N'" & oValue & "'"

            Else
                oPropertySQL = "ModelCode ='" & oValue & "'"
            End If

        ElseIf PropertyInternalName.ToUpper = "MANUFACTURER" Then
            ' The lookup gets the name with apostrophes un-doubled, as typed. The fragment then
            ' stores the returned numeric ID unquoted in ManufacturerID instead of the name.
            oManufacturerlID = GetMasterPropertyID("Manufacturer", "Manufacturer", oValue.Replace("''", "'"), "", 0, 0)
            oPropertySQL = "ManufacturerID =" & oManufacturerlID
        Else
            If MiscFunctions.UseSQLLibrary = True Then
                ' Any other property name is used directly as a Components column name, so it must
                ' match an existing column exactly.
                oPropertySQL = PropertyInternalName & " =N'" & oValue & "'"

            Else
                oPropertySQL = PropertyInternalName & " ='" & oValue & "'"
            End If

        End If

        ' Adds a fragment to a comma-separated SET list that the caller executes later. Starting
        ' from "", setting ModelCode "A1" gives "ModelCode ='A1'", and then Description "x" gives
        ' "ModelCode ='A1',Description ='x'".
        If oSQL.Trim() = "" Then
            oSQL = oSQL & oPropertySQL
        Else
            oSQL = oSQL & "," & oPropertySQL
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs its own complete UPDATE on the Components row at once instead of adding to a shared SET
    ''' list. It has no length check.
    ''' </summary>
    Public Function UpdateMandatoryProperty(ByVal PropertyInternalName As String, ByVal modelCodeID As String, ByVal oValue As String) As Boolean

        Dim oPropertySQL As String = String.Empty
        Dim oManufacturerlID As Integer

        'TO REPLACE CHARACTER ' WITH '' TO AVOID SQL ERROR
        oValue = oValue.Replace("'", "''")

        If PropertyInternalName.ToUpper = "MODELCODE" Then
            If MiscFunctions.UseSQLLibrary = True Then
                ' modelCodeID is put into the WHERE clause unquoted, so it must be numeric text.
                oPropertySQL = "Update Components Set ModelCode =N'" & oValue & "' Where ModelCodeID=" & modelCodeID
            Else
                oPropertySQL = "Update Components Set ModelCode ='" & oValue & "' Where ModelCodeID=" & modelCodeID
            End If

        ElseIf PropertyInternalName.ToUpper = "MANUFACTURER" Then
            ' As in the other overload, the manufacturer name is turned into its master ID before
            ' it is stored.
            oManufacturerlID = GetMasterPropertyID("Manufacturer", "Manufacturer", oValue.Replace("''", "'"), "", 0, 0)
            oPropertySQL = "Update Components Set ManufacturerID =" & oManufacturerlID & " Where ModelCodeID=" & modelCodeID
        Else
            If MiscFunctions.UseSQLLibrary = True Then

                oPropertySQL = "Update Components Set " & PropertyInternalName & " =N'" & oValue & "' Where ModelCodeID=" & modelCodeID
            Else

                oPropertySQL = "Update Components Set " & PropertyInternalName & " ='" & oValue & "' Where ModelCodeID=" & modelCodeID
            End If

        End If

        ' The method's result is the Boolean that TransactedCommandExicuteNonQuery returns for
        ' this single statement.
        Return TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0)
    End Function

    Public Function UpdateModelApplication(ByVal modelCodeID As String, ByVal ApplicationID As Integer) As Boolean
        ' Both IDs are concatenated without quotes, so modelCodeID must be numeric text for the
        ' statement to parse.
        Dim oPropertySQL As String = "Update Components Set ApplicationID =" & ApplicationID & " Where ModelCodeID=" & modelCodeID
        Return TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0)
    End Function

    ''' <summary>
    ''' Updates the Object Class of a given Model of a Component,
    ''' redundancy in data since an extra table is used
    ''' </summary>
    ''' <param name="modelCodeID">The model code ID.</param>
    ''' <param name="ComponentTypeID">ID of the new Object Class.</param>
    ''' <returns></returns>
    Public Function UpdateModelComponentType(ByVal modelCodeID As String, ByVal ComponentTypeID As Integer) As Boolean
        ' Only the ComponentTypeID column of the Components row is changed.
        Dim oPropertySQL As String = "Update Components Set ComponentTypeID =" & ComponentTypeID & " Where ModelCodeID=" & modelCodeID
        Return TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0)
    End Function

    Public Function UpdateCavityName(ByVal oldName As String, ByVal newName As String, ByVal category As String) As Boolean
        ' Renames every CavityName row whose name equals oldName and sets DefinedBy to category on
        ' those same rows. All three values have their apostrophes doubled.
        Dim oPropertySQL As String = "Update CavityName Set CavityName ='" & newName.Replace("'", "''") & "', DefinedBy ='" & category.Replace("'", "''") & "' Where CavityName ='" & oldName.Replace("'", "''") & "'"
        Return TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0)
    End Function

    Public Function UpdateManufacturer(ByVal oldManufacturer As String, ByVal newManufacturer As String) As Boolean
        ' Every Manufacturer row with the old name is renamed. Components link to it through
        ' ManufacturerID, so their links stay in place.
        Dim oPropertySQL As String = "Update Manufacturer Set Manufacturer ='" & newManufacturer.Replace("'", "''") & "' Where Manufacturer ='" & oldManufacturer.Replace("'", "''") & "'"
        Return TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0)
    End Function

    ''' <summary>
    ''' Renames a value in the master list behind a property, or adds it as a new value when the old
    ''' one is not in the list.
    ''' </summary>
    Public Function UpdateMasterPropertyValue(ByVal internalName As String, ByVal oldPropertyValue As String, ByVal newPropertyValue As String) As Boolean

        Dim oTableInfo As String = String.Empty
        Dim oFieldName As String = String.Empty
        Dim oTableName As String

        ' GetTableName returns the master table and fills oFieldName by reference. Both are used
        ' as identifiers in the SQL below.
        oTableName = GetTableName(internalName, oTableInfo, oFieldName)

        ' The old value is passed with apostrophes doubled, so the existence check works on the
        ' escaped form.
        If IsMasterPropertyValueExists(oTableName, oFieldName, oldPropertyValue.Replace("'", "''")) = True Then
            ' Every row holding the old value is renamed in place.
            Dim oPropertySQL As String = "Update " & oTableName & " Set " & oFieldName & " = " & "'" & newPropertyValue.Replace("'", "''") & "'" & " Where " & oFieldName & " = " & "'" & oldPropertyValue.Replace("'", "''") & "'"
            Return TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0)
        Else
            ' When the old value is not found, nothing is renamed, and the new value is inserted
            ' instead with apostrophes already doubled.
            Return InsertMasterPropertyValue(internalName, newPropertyValue.Replace("'", "''"))
        End If


    End Function

    ''' <summary>
    ''' Stores one property value for a model. It reads the property's definition from
    ''' GetPropertyAttributes and then writes either a master-list ID or the value itself into the
    ''' property's linked table.
    ''' </summary>
    Public Function UpdatePropertyValue(ByVal InternalName As String, ByVal modelCodeID As String, ByVal oValue As String) As Boolean
        Dim oPropertySQL As String
        Dim drGroupAttributes As DataTable

        ' A blank or whitespace-only value removes the model's link to the property instead of
        ' storing an empty value.
        If oValue.Trim() = String.Empty Then
            Return DeletePropertyLink(InternalName, modelCodeID)
        End If

        'TO REPLACE CHARACTER ' WITH '' TO AVOID SQL ERROR
        oValue = oValue.Replace("'", "''")
        ' Only the first row of the attributes table is used below.
        drGroupAttributes = GetPropertyAttributes(InternalName)

        If Not drGroupAttributes Is Nothing Then
            ' Exit Function here returns False, the default Boolean, when the property has no
            ' definition rows.
            If drGroupAttributes.Rows.Count = 0 Then Exit Function
        End If
        Dim useMasterList As Boolean = drGroupAttributes.Rows(0)("UseMasterList")
        Dim propertyType As Integer = drGroupAttributes.Rows(0)("PropertyDataType")
        Dim oTable As String = String.Empty
        Dim oField As String = String.Empty
        ' LinkedTableName holds the per-model rows, and InternalFieldName is the field used for
        ' the master-list lookup.
        oTable = drGroupAttributes.Rows(0)("LinkedTableName").ToString()
        oField = drGroupAttributes.Rows(0)("InternalFieldName").ToString()
        ' TableName has two roles: the master table name when a master list is used, and otherwise
        ' the column name in the linked table.
        Dim oMasterField As String = drGroupAttributes.Rows(0)("TableName").ToString()
        Dim oMasterFieldId As Integer


        If useMasterList Then
            ' Returns the ID of the value in the master table. It gets the value with apostrophes
            ' un-doubled, as typed.
            oMasterFieldId = GetMasterPropertyID(oMasterField, oField, oValue.Replace("''", "'"), "", 0, 0)
            Dim intOldComponentMasterPropertyRef As Integer = 0

            If IsPropertyLinkedToModelCode(oTable, modelCodeID) Then
                ' The link column is the master name plus "ID". For TableName "Color" this is
                ' ColorID. If a row for the model already exists, it is repointed.
                oPropertySQL = "Update " & oTable & " Set " & oMasterField & "ID = " & oMasterFieldId & " Where ModelCodeID = " & modelCodeID
                If TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0) Then

                    Return True
                Else
                    Return False
                End If
            Else
                ' With no existing row, a new link row pairs the model with the master ID.
                oPropertySQL = "Insert into " & oTable & "(ModelCodeID," & oMasterField & "ID) Values(" & modelCodeID & "," & oMasterFieldId & ")"
                If TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0) Then

                    Return True
                Else
                    Return False
                End If
            End If
        Else
            ' Without a master list, the value itself is stored in the bracketed column
            ' [TableName] of the linked table. Existing rows are updated and missing rows are
            ' inserted.
            If IsPropertyLinkedToModelCode(oTable, modelCodeID) Then
                If IsYesNoProperty(InternalName) Then
                    ' Input is compared, case-insensitively, to the localized "Yes" resource.
                    ' Anything else, including an English "Yes" under a different localized
                    ' string, becomes "No", and GetYesNoValue then turns that word into the stored
                    ' literal.
                    If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                        oValue = "Yes"
                    Else
                        oValue = "No"
                    End If

                    oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & (MiscFunctions.GetYesNoValue(oValue)) & " Where ModelCodeID = " & modelCodeID
                ElseIf IsNumericPropertyByDataType(propertyType) Then
                    ' In a comma-decimal culture with the SQL library, thousands dots are removed
                    ' and the comma becomes a point. For example, "1.234,5" becomes "1234.5",
                    ' which NumericSqlLiteral writes unquoted.
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And MiscFunctions.UseSQLLibrary Then
                        oValue = oValue.Replace(".", "")
                        oValue = oValue.Replace(",", ".")
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & NumericSqlLiteral(oValue) & " Where ModelCodeID = " & modelCodeID
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        ' A comma-decimal culture without the SQL library stores the value quoted
                        ' exactly as typed, comma and all.
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And (oValue.Contains(",") = True) Then
                        ' A point-decimal culture with a comma in the value, such as "1,234.5", is
                        ' also stored quoted as typed.
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    Else
                        ' Otherwise NumericSqlLiteral writes the value bare when it parses as an
                        ' invariant decimal, and quoted when it does not.
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & NumericSqlLiteral(oValue) & " Where ModelCodeID = " & modelCodeID
                    End If
                ElseIf IsPropertyCurencyType(propertyType) Then
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And MiscFunctions.UseSQLLibrary Then
                        oValue = oValue.Replace(".", "")
                        oValue = oValue.Replace(",", ".")
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & NumericSqlLiteral(oValue) & " Where ModelCodeID = " & modelCodeID
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And (oValue.Contains(",") = True) Then
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    Else
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & NumericSqlLiteral(oValue) & " Where ModelCodeID = " & modelCodeID
                    End If
                Else
                    ' Any other type is stored as a quoted string, with the N prefix under the SQL
                    ' library.
                    If MiscFunctions.UseSQLLibrary = True Then
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = N'" & oValue & "' Where ModelCodeID = " & modelCodeID
                    Else
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    End If
                End If
                If TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0) Then

                    Return True
                Else
                    Return False
                End If
            Else
                ' The insert path repeats the update path's type handling but builds INSERT
                ' statements with ModelCodeID and the value column.
                If IsYesNoProperty(propertyType) Then
                    If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                        oValue = "Yes"
                    Else
                        oValue = "No"
                    End If


                    oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & MiscFunctions.GetYesNoValue(oValue) & ")"
                ElseIf IsNumericPropertyByDataType(propertyType) Then
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And MiscFunctions.UseSQLLibrary Then
                        oValue = oValue.Replace(".", "")
                        oValue = oValue.Replace(",", ".")
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & NumericSqlLiteral(oValue) & ")"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And (oValue.Contains(",") = True) Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    Else
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & NumericSqlLiteral(oValue) & ")"
                    End If
                ElseIf IsPropertyCurencyType(propertyType) Then
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And MiscFunctions.UseSQLLibrary Then
                        oValue = oValue.Replace(".", "")
                        oValue = oValue.Replace(",", ".")
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & NumericSqlLiteral(oValue) & ")"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And (oValue.Contains(",") = True) Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    Else
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & NumericSqlLiteral(oValue) & ")"

                    End If
                Else
                    If MiscFunctions.UseSQLLibrary = True Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",N'" & oValue & "')"
                    Else
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    End If
                End If
                If TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0) Then

                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Does the same job as UpdatePropertyValue but takes the property definition as DataRows
    ''' supplied by the caller. It matches the type by its name string, and it passes the property's
    ''' name, data type and text column length to the executor.
    ''' </summary>
    Public Function UpdatePropertyValueNew(ByVal r() As DataRow, ByVal InternalName As String, ByVal modelCodeID As String, ByVal oValue As String, ByVal compProperty As PropertySpec) As Boolean
        Dim oPropertySQL As String
        If oValue.Trim() = String.Empty Then
            ' The blank-value deletion also works from the supplied rows.
            Return DeletePropertyLinkNew(r, modelCodeID)
        End If
        Dim dm As Integer
        'TO REPLACE CHARACTER ' WITH '' TO AVOID SQL ERROR
        oValue = oValue.Replace("'", "''")
        If Not r Is Nothing Then
            ' An empty row array ends the method with the default False.
            If r.Length = 0 Then Exit Function
        End If
        Dim useMasterList As Boolean = r(0)("UseMasterList")
        ' PropertyType is a string here and is matched against the literal names "Yes/No",
        ' "Number" and "Currency". Any other name is treated as text.
        Dim propertyType As String = r(0)("PropertyType")
        Dim oTable As String = String.Empty
        Dim oField As String = String.Empty
        oTable = r(0)("LinkedTableName").ToString()
        oField = r(0)("InternalFieldName").ToString()
        Dim oMasterField As String = r(0)("TableName").ToString()
        Dim oMasterFieldId As Integer

        If useMasterList Then
            oMasterFieldId = GetMasterPropertyID(oMasterField, oField, oValue.Replace("''", "'"), "", 0, 0)
            Dim intOldComponentMasterPropertyRef As Integer = 0

            If IsPropertyLinkedToModelCode(oTable, modelCodeID) Then
                oPropertySQL = "Update " & oTable & " Set " & oMasterField & "ID = " & oMasterFieldId & " Where ModelCodeID = " & modelCodeID
                If TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0) Then

                    Return True
                Else
                    Return False
                End If
            Else
                oPropertySQL = "Insert into " & oTable & "(ModelCodeID," & oMasterField & "ID) Values(" & modelCodeID & "," & oMasterFieldId & ")"
                If TransactedCommandExicuteNonQuery(oPropertySQL, "", 0, 0) Then

                    Return True
                Else
                    Return False
                End If
            End If
        Else
            If IsPropertyLinkedToModelCode(oTable, modelCodeID) Then
                If propertyType = "Yes/No" Then
                    If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                        oValue = "Yes"
                    Else
                        oValue = "No"
                    End If

                    oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & (MiscFunctions.GetYesNoValue(oValue)) & " Where ModelCodeID = " & modelCodeID

                ElseIf propertyType = "Number" Then

                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And MiscFunctions.UseSQLLibrary Then
                        oValue = oValue.Replace(".", "")
                        oValue = oValue.Replace(",", ".")
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & NumericSqlLiteral(oValue) & " Where ModelCodeID = " & modelCodeID
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And (oValue.Contains(",") = True) Then
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    Else
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & NumericSqlLiteral(oValue) & " Where ModelCodeID = " & modelCodeID
                    End If
                ElseIf propertyType = "Currency" Then

                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And MiscFunctions.UseSQLLibrary Then
                        oValue = oValue.Replace(".", "")
                        oValue = oValue.Replace(",", ".")
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & NumericSqlLiteral(oValue) & " Where ModelCodeID = " & modelCodeID
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And (oValue.Contains(",") = True) Then
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    Else
                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = " & NumericSqlLiteral(oValue) & " Where ModelCodeID = " & modelCodeID

                    End If
                Else

                    If MiscFunctions.UseSQLLibrary = True Then

                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = N'" & oValue & "' Where ModelCodeID = " & modelCodeID
                    Else

                        oPropertySQL = "Update " & oTable & " Set [" & oMasterField & "] = '" & oValue & "' Where ModelCodeID = " & modelCodeID
                    End If

                End If
                Try
                    ' Only Text properties look up their column's size. For other types dm stays
                    ' 0.
                    If compProperty.Datatype = PropertySpec.EnumDataType.Text Then
                        Dim dr As DataTable
                        Dim str As String

                        dr = GetComponentsLength(oTable, oMasterField)

                        If Not dr Is Nothing AndAlso dr.Rows.Count > 0 Then
                            ' CHARACTER_MAXIMUM_LENGTH is the standard schema column holding a
                            ' text column's declared length.
                            str = dr.Rows(0)("CHARACTER_MAXIMUM_LENGTH")
                        Else
                            ' When no length row comes back, 100 is used as the limit.
                            str = "100"
                        End If
                        ' Under Option Strict Off the string converts to Integer implicitly. A
                        ' DBNull or non-numeric length throws into the Catch below, which ignores
                        ' it on this update path and leaves dm unchanged.
                        dm = str
                    End If

                Catch ex As Exception

                End Try


                ' Unlike the other callers, this one passes the property's name, data type and
                ' column length instead of "", 0 and 0.
                If TransactedCommandExicuteNonQuery(oPropertySQL, compProperty.Name, compProperty.Datatype, dm) Then

                    Return True
                Else
                    Return False
                End If
            Else
                ' The insert path mirrors the update path above, with the same type names and
                ' separator cases.
                If propertyType = "Yes/No" Then
                    If oResManager.GetString("Yes").ToUpperInvariant = oValue.Trim.ToUpperInvariant Then
                        oValue = "Yes"
                    Else
                        oValue = "No"
                    End If

                    oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & (MiscFunctions.GetYesNoValue(oValue)) & ")"
                ElseIf propertyType = "Number" Then

                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And MiscFunctions.UseSQLLibrary Then
                        oValue = oValue.Replace(".", "")
                        oValue = oValue.Replace(",", ".")
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & NumericSqlLiteral(oValue) & ")"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And (oValue.Contains(",") = True) Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    Else
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & NumericSqlLiteral(oValue) & ")"

                    End If
                ElseIf propertyType = "Currency" Then
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And MiscFunctions.UseSQLLibrary Then
                        oValue = oValue.Replace(".", "")
                        oValue = oValue.Replace(",", ".")
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & NumericSqlLiteral(oValue) & ")"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And (oValue.Contains(",") = True) Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    Else
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & "," & NumericSqlLiteral(oValue) & ")"

                    End If
                Else

                    If MiscFunctions.UseSQLLibrary = True Then
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",N'" & oValue & "')"
                    Else
                        oPropertySQL = "Insert into " & oTable & "(ModelCodeID,[" & oMasterField & "]) Values(" & modelCodeID & ",'" & oValue & "')"
                    End If


                End If
                ' The same length lookup as the update path, except that here a failure returns
                ' False before anything is written.
                Try
                    If compProperty.Datatype = PropertySpec.EnumDataType.Text Then
                        Dim dr As DataTable
                        Dim str As String

                        dr = GetComponentsLength(oTable, oMasterField)

                        If Not dr Is Nothing AndAlso dr.Rows.Count > 0 Then
                            str = dr.Rows(0)("CHARACTER_MAXIMUM_LENGTH")
                        Else
                            str = "100"
                        End If
                        dm = str
                    End If

                Catch ex As Exception
                    Return False
                End Try

                If TransactedCommandExicuteNonQuery(oPropertySQL, compProperty.Name, compProperty.Datatype, dm) Then

                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Decides how a numeric string goes into SQL. If it parses as a decimal under the invariant
    ''' culture it is returned unchanged for bare use, and otherwise it is wrapped as a quoted
    ''' string literal.
    ''' </summary>
    Private Shared Function NumericSqlLiteral(ByVal value As String) As String
        Dim parsed As Decimal
        ' NumberStyles.Float allows a sign, a decimal point, an exponent and surrounding spaces,
        ' but not thousands separators. So "12.5" and "1e3" pass, while "1,5" fails.
        If Decimal.TryParse(value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, parsed) Then
            Return value
        End If
        ' A value that fails to parse is quoted with its apostrophes doubled. For example, "1,5"
        ' becomes '1,5'.
        Return "'" & value.Replace("'", "''") & "'"
    End Function
End Class
