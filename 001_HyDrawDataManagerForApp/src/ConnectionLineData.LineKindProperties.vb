Imports System.Data
Imports System.Data.OleDb
Imports HyDrawSystem
Partial Public Class ConnectionLineData
    Implements IDisposable


    ''' <summary>
    ''' Stores one extra property value for one line in a per-property table. The table is named
    ''' "TableName" followed by PropInternalName and holds a LineID column plus a column named after
    ''' the property. If the table exists, a count on LineID picks between an Update of the existing
    ''' row and an Insert of a new one; if it does not exist, the table is created first and the
    ''' value inserted. IsNumericProperty and IsYesNoProperty decide how the value is written as
    ''' SQL, and everything else is quoted text. There is no declared return type; the result is
    ''' whatever TransactedCommandExicuteNonQuery returns for the last statement.
    ''' </summary>
    Public Function UpdatePipeOrTubeOtherProperties(ByVal LineID As Integer, ByVal PropValue As String, ByVal PropInternalName As String)
        Dim sCommand As String
        ' Single quotes are doubled so that a value such as 10' pipe becomes 10'' pipe and stays
        ' inside the quoted literals built below. Numeric and yes/no values pass through this too,
        ' before their own handling.
        If PropValue IsNot Nothing Then PropValue = PropValue.Replace("'", "''")
        ' Every statement in this method builds the table name the same way. CheckIfTableExists,
        ' the count query, the Update, the Insert and the CREATE TABLE therefore all refer to one
        ' table, and changing the prefix in one place alone would split them.
        If CheckIfTableExists("TableName" & PropInternalName) = True Then
            'If property value is already there modify else insert
            sCommand = "Select count(LineID) from TableName" & PropInternalName & " where LineID=" & LineID
            Dim bExists As Boolean
            ' The count of rows already holding this LineID is read as a Boolean. A True result
            ' sends the value through Update and anything else through Insert, so a LineID that
            ' already has a row gets its value overwritten rather than a second row added.
            bExists = GetBooleanValueUsingCommandExecuteScalar(sCommand)
            If bExists = True Then
                ' Numeric properties are formatted according to the current culture's decimal
                ' separator and to UseSQLLibrary. The four cases below are tested in order, and
                ' the first match wins.
                If IsNumericProperty(PropInternalName) Then
                    ' Comma culture with UseSQLLibrary: commas become dots before
                    ' NumericSqlLiteral, for the reason given in the Insert branch below, so
                    ' "12,5" becomes "12.5". Unlike the next case, an empty value is not turned
                    ' into Null here.
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And
                                UseSQLLibrary = True Then
                        PropValue = PropValue.Replace(",", ".")
                        sCommand = "Update TableName" & PropInternalName & " set " & PropInternalName & " = " & NumericSqlLiteral(PropValue) & " where LineID=" & LineID & ""
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        PropValue = PropValue.Replace(".", ",")
                        ' An empty value skips CDbl, which would throw on an empty string, and
                        ' sets the column to Null instead.
                        If PropValue <> "" Then
                            sCommand = "Update TableName" & PropInternalName & " set " & PropInternalName & " = '" & CDbl(PropValue) & "' where LineID=" & LineID & ""
                        Else
                            sCommand = "Update TableName" & PropInternalName & " set " & PropInternalName & " = Null where LineID=" & LineID & ""
                        End If

                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And PropValue.Contains(",") Then
                        sCommand = "Update TableName" & PropInternalName & " set " & PropInternalName & " = '" & PropValue & "' where LineID=" & LineID & ""
                    ElseIf PropValue <> "" Then
                        sCommand = "Update TableName" & PropInternalName & " set " & PropInternalName & " = " & NumericSqlLiteral(PropValue) & " where LineID=" & LineID & ""
                    Else
                        sCommand = "Update TableName" & PropInternalName & " set " & PropInternalName & " = Null where LineID=" & LineID & ""
                    End If
                ElseIf IsYesNoProperty(PropInternalName) Then
                    ' Yes/no properties compare the trimmed value, ignoring case, with the
                    ' resource string for "Yes". So " yes " matches when that string is "Yes" and
                    ' stores 1, while any other text, including an empty string, stores 0.
                    If oResManager.GetString("Yes").ToUpperInvariant = PropValue.Trim.ToUpperInvariant Then
                        PropValue = "1"
                    Else
                        PropValue = "0"
                    End If
                    ' The 1 or 0 is written unquoted, as a number for the yes/no column.
                    sCommand = "Update TableName" & PropInternalName & " set " & PropInternalName & " = " & PropValue & " where LineID=" & LineID & ""
                Else
                    ' Every other property is written as quoted text and relies on the quote
                    ' doubling done at the start of the method.
                    sCommand = "Update TableName" & PropInternalName & " set " & PropInternalName & " = '" & PropValue & "' where LineID=" & LineID & ""

                End If
                ' Only the Update's result goes back to the caller; the count query's outcome is
                ' not returned.
                Return TransactedCommandExicuteNonQuery(sCommand)

            Else
                ' Insert path for a LineID with no row yet. It follows the same culture cases as
                ' the Update path, but creates a row holding the LineID and the value together.
                If IsNumericProperty(PropInternalName) Then
                    If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And
                                UseSQLLibrary = True Then

                        'This condition is to cover the case when CurrentCulture = French-France and
                        'UseSQLLibrary = True
                        'In this case, the decimal separator can be "," if CurrentCulture assigned correctly at ConnectionManager::ReadFromXML()
                        'but Access SQL driver still requires "." as decimal separator. MS Access solver(NOT SQL solver) can work well with ","
                        'So when value is going to be written to DB, "," should be replaced by "."
                        PropValue = PropValue.Replace(",", ".")
                        ' For example, under a comma culture with UseSQLLibrary, "3,75" becomes
                        ' "3.75" and is inserted through NumericSqlLiteral.
                        sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & NumericSqlLiteral(PropValue) & ")"
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
                        ' As in the Update path, "3.75" becomes "3,75" for CDbl, and an empty
                        ' value inserts Null rather than reaching CDbl.
                        PropValue = PropValue.Replace(".", ",")
                        If PropValue <> "" Then
                            sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & CDbl(PropValue) & "')"
                        Else
                            sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",Null)"
                        End If
                    ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And PropValue.Contains(",") Then
                        'Use NumberDecimalSeparator rather than Provider to avoid exception for China Simplified.
                        sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & PropValue & "')"
                    Else
                        ' Unlike the Update path, this case has no separate empty-string check, so
                        ' an empty value is passed to NumericSqlLiteral as it is.
                        sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & NumericSqlLiteral(PropValue) & ")"
                    End If
                ElseIf IsYesNoProperty(PropInternalName) Then
                    ' Same localized "Yes" comparison as in the Update path, mapping the value to
                    ' 1 or 0.
                    If oResManager.GetString("Yes").ToUpperInvariant = PropValue.Trim.ToUpperInvariant Then
                        PropValue = "1"
                    Else
                        PropValue = "0"
                    End If
                    ' The 1 or 0 is inserted unquoted next to the LineID.
                    sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & PropValue & ")"
                Else
                    ' Text properties insert the quote-doubled value inside single quotes.
                    sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & PropValue & "')"

                End If
                Return TransactedCommandExicuteNonQuery(sCommand)
            End If
        Else
            'Create Table  and insert value
            If IsNumericProperty(PropInternalName) Then
                ' A missing table for a numeric property is created with a LineID column and a
                ' property column. The type names "Number" and "DOUBLE" go through GetDataType
                ' before being placed in the statement.
                sCommand = "CREATE TABLE TableName" & PropInternalName & "(LineID " & GetDataType("Number") & "," & PropInternalName & " " & GetDataType("DOUBLE") & ")"
                ' The CREATE TABLE result is not checked; the method goes straight on to the
                ' insert, whose result is the one returned.
                TransactedCommandExicuteNonQuery(sCommand)
                ' On this first write no decimal-separator handling is done. The value reaches
                ' NumericSqlLiteral exactly as received, apart from quote doubling, so under a
                ' comma culture "12,5" is not rewritten the way it is on later writes to an
                ' existing table.
                sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & NumericSqlLiteral(PropValue) & ")"
            ElseIf IsYesNoProperty(PropInternalName) Then
                ' The yes/no value is mapped to 1 or 0 before the table is created, using the same
                ' localized "Yes" comparison.
                If oResManager.GetString("Yes").ToUpperInvariant = PropValue.Trim.ToUpperInvariant Then
                    PropValue = "1"
                Else
                    PropValue = "0"
                End If
                ' Yes/no tables get a property column of type "LOGICAL" through GetDataType.
                sCommand = "CREATE TABLE TableName" & PropInternalName & "(LineID " & GetDataType("Number") & "," & PropInternalName & " " & GetDataType("LOGICAL") & ")"
                TransactedCommandExicuteNonQuery(sCommand)
                sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & "," & PropValue & ")"
            Else
                ' Any other property gets a "TEXT(100)" column through GetDataType, and the
                ' quote-doubled text is inserted into it.
                sCommand = "CREATE TABLE TableName" & PropInternalName & "(LineID " & GetDataType("Number") & "," & PropInternalName & " " & GetDataType("TEXT(100)") & ")"
                TransactedCommandExicuteNonQuery(sCommand)
                sCommand = "Insert into TableName" & PropInternalName & "(LineID," & PropInternalName & ") values(" & LineID & ",'" & PropValue & "')"
            End If
            ' The caller receives the result of the insert that follows table creation.
            Return TransactedCommandExicuteNonQuery(sCommand)
        End If
    End Function


    ''' <summary>
    ''' Lists the distinct display names of model properties linked to any of the four line types
    ''' Pipe, Tube, Hose and DrillHole. Each type ID comes from GetLineTypeID, called with the
    ''' localized resource string for that type's name.
    ''' </summary>
    Public Function GetConnectionModelProperties() As DataTable
        Dim PipeTypeID As Integer
        ' GetLineTypeID runs once per type on every call; nothing here keeps the IDs between
        ' calls.
        PipeTypeID = GetLineTypeID(oResManager.GetString("Pipe"))
        Dim TubeTypeID As Integer
        TubeTypeID = GetLineTypeID(oResManager.GetString("Tube"))
        Dim HoseTypeID As Integer
        HoseTypeID = GetLineTypeID(oResManager.GetString("Hose"))
        Dim DrillHoleTypeID As Integer
        DrillHoleTypeID = GetLineTypeID(oResManager.GetString("DrillHole"))
        Dim sCommand As String
        ' The four IDs fill an IN list. DISTINCT folds a property linked to several of these line
        ' types into one row.
        sCommand = "Select DISTINCT DisplayName from ConnectionProperty,LinkedPhysicalConnectionModelProperties where LinkedPhysicalConnectionModelProperties.PropertyID=ConnectionProperty.PropertyID and LinkedPhysicalConnectionModelProperties.LineTypeID in ( " & PipeTypeID & "," & TubeTypeID & "," & HoseTypeID & "," & DrillHoleTypeID & ")"
        ' The result is a DataTable named "ConnectionModelProperties" with a single DisplayName
        ' column.
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionModelProperties")
    End Function
    ''' <summary>
    ''' Same query shape as GetConnectionModelProperties, but over design properties and their link
    ''' table.
    ''' </summary>
    Public Function GetConnectionDesignProperties() As DataTable
        Dim PipeTypeID As Integer
        PipeTypeID = GetLineTypeID(oResManager.GetString("Pipe"))
        Dim TubeTypeID As Integer
        TubeTypeID = GetLineTypeID(oResManager.GetString("Tube"))
        Dim HoseTypeID As Integer
        HoseTypeID = GetLineTypeID(oResManager.GetString("Hose"))
        Dim DrillHoleTypeID As Integer
        DrillHoleTypeID = GetLineTypeID(oResManager.GetString("DrillHole"))
        Dim sCommand As String
        ' The four line type IDs again form an IN list, and DISTINCT keeps one row per display
        ' name.
        sCommand = "Select DISTINCT DisplayName from ConnectionDesignProperty,LinkedPhysicalConnectionDesignProperties where LinkedPhysicalConnectionDesignProperties.PropertyID=ConnectionDesignProperty.PropertyID and LinkedPhysicalConnectionDesignProperties.LineTypeID in ( " & PipeTypeID & "," & TubeTypeID & "," & HoseTypeID & "," & DrillHoleTypeID & ")"
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionDesignProperties")
    End Function
    ''' <summary>
    ''' Same query shape again, over display properties and their link table. The returned DataTable
    ''' is named "ConnectionDesignProperties".
    ''' </summary>
    Public Function GetConnectionDisplayProperties() As DataTable
        Dim PipeTypeID As Integer
        PipeTypeID = GetLineTypeID(oResManager.GetString("Pipe"))
        Dim TubeTypeID As Integer
        TubeTypeID = GetLineTypeID(oResManager.GetString("Tube"))
        Dim HoseTypeID As Integer
        HoseTypeID = GetLineTypeID(oResManager.GetString("Hose"))
        Dim DrillHoleTypeID As Integer
        DrillHoleTypeID = GetLineTypeID(oResManager.GetString("DrillHole"))
        Dim sCommand As String
        sCommand = "Select DISTINCT DisplayName from ConnectionDisplayProperties,LinkedPhysicalConnectionDisplayProperties where LinkedPhysicalConnectionDisplayProperties.PropertyID=ConnectionDisplayProperties.PropertyID and LinkedPhysicalConnectionDisplayProperties.LineTypeID in ( " & PipeTypeID & "," & TubeTypeID & "," & HoseTypeID & "," & DrillHoleTypeID & ")"
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionDesignProperties")
    End Function

    ''' <summary>
    ''' Electrical counterpart of GetConnectionModelProperties. Only the Wire line type is matched,
    ''' using an equality test instead of an IN list.
    ''' </summary>
    Public Function GetConnectionModelPropertiesElectrical() As DataTable
        Dim WireTypeID As Integer
        WireTypeID = GetLineTypeID(oResManager.GetString("Wire"))
        Dim sCommand As String
        sCommand = "Select DISTINCT DisplayName from ConnectionProperty,LinkedPhysicalConnectionModelProperties where LinkedPhysicalConnectionModelProperties.PropertyID=ConnectionProperty.PropertyID and LinkedPhysicalConnectionModelProperties.LineTypeID=" & WireTypeID & ""
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionModelPropertiesElectrical")
    End Function
    ''' <summary>
    ''' Design properties linked to the Wire line type, one row per distinct display name.
    ''' </summary>
    Public Function GetConnectionDesignPropertiesElectrical() As DataTable
        Dim WireTypeID As Integer
        WireTypeID = GetLineTypeID(oResManager.GetString("Wire"))
        Dim sCommand As String
        sCommand = "Select DISTINCT DisplayName from ConnectionDesignProperty,LinkedPhysicalConnectionDesignProperties where LinkedPhysicalConnectionDesignProperties.PropertyID=ConnectionDesignProperty.PropertyID and LinkedPhysicalConnectionDesignProperties.LineTypeID=" & WireTypeID & ""
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionDesignPropertiesElectrical")
    End Function
    ''' <summary>
    ''' Display properties linked to the Wire line type, one row per distinct display name.
    ''' </summary>
    Public Function GetConnectionDisplayPropertiesElectrical() As DataTable
        Dim WireTypeID As Integer
        WireTypeID = GetLineTypeID(oResManager.GetString("Wire"))
        Dim sCommand As String
        sCommand = "Select DISTINCT DisplayName from ConnectionDisplayProperties,LinkedPhysicalConnectionDisplayProperties where LinkedPhysicalConnectionDisplayProperties.PropertyID=ConnectionDisplayProperties.PropertyID and LinkedPhysicalConnectionDisplayProperties.LineTypeID=" & WireTypeID & ""
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionDisplayPropertiesElectrical")
    End Function

    ''' <summary>
    ''' Builds a Properties collection of the model properties available to one connection type on
    ''' the Pipe line type. GetConnectionTypeID turns the internal name into the connection type ID.
    ''' The query joins properties, their line-type links and the connection-to-line-type links,
    ''' keeping rows that match both that connection type and Pipe.
    ''' </summary>
    Public Function GetConnectionModelPropertiesForAppsExternal(ByVal ConnectionTypeIntName As String, ByVal unitType As Utilities.EnumUnitType) As Properties
        Dim PipeTypeID As Integer
        PipeTypeID = GetLineTypeID(oResManager.GetString("Pipe"))
        Dim CID As Integer
        CID = GetConnectionTypeID(ConnectionTypeIntName)
        Dim Command As String
        'Select command selects DISTINCT instead of only Select
        Command = "SELECT distinct InternalName,DisplayName,PropertyDataType,DisplayProperty,UnitCategory FROM ConnectionProperty,LinkedPhysicalConnectionModelProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionProperty.PropertyId = LinkedPhysicalConnectionModelProperties.PropertyID and LinkedPhysicalConnectionModelProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & CID & " and LinkedConnectionLineWithLineType.LineTypeID=" & PipeTypeID & ""
        ' The rows are read once into a DataTable and then turned into PropertySpec objects in row
        ' order.
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(Command, "ConnectionModelPropertiesExternal")
        Dim Props As Properties
        Props = New Properties
        ' One PropertySpec is built per row; with no rows the loop never runs and an empty
        ' Properties is returned. Each column value is assigned straight from the row, so
        ' PropertySpec's member types decide how these values convert.
        For i = 0 To dt.Rows.Count - 1
            Dim PropSpec As PropertySpec
            PropSpec = New PropertySpec
            PropSpec.InternalName = dt.Rows(i).Item("InternalName")
            PropSpec.Name = dt.Rows(i).Item("DisplayName")
            PropSpec.Displayable = dt.Rows(i).Item("DisplayProperty")
            PropSpec.Datatype = dt.Rows(i).Item("PropertyDataType")
            'Return unit category value from the current command.
            PropSpec.UnitCategory = dt.Rows(i).Item("UnitCategory")
            ' Each spec starts hidden with an empty value, so the collection describes which
            ' properties exist, not their values for any line.
            PropSpec.Visible = False
            PropSpec.Value = String.Empty
            Props.AddProperty(PropSpec)
            ' Clearing the local after AddProperty leaves the spec already held by Props
            ' untouched.
            PropSpec = Nothing
        Next
        Return Props
    End Function

    ''' <summary>
    ''' Same as GetConnectionModelPropertiesForAppsExternal, but takes the connection type's model
    ''' properties from the DrillHole line type instead of Pipe.
    ''' </summary>
    Public Function GetConnectionModelPropertiesForAppsInternal(ByVal ConnectionTypeIntName As String, ByVal unitType As Utilities.EnumUnitType) As Properties
        Dim DrillHoleTypeID As Integer
        DrillHoleTypeID = GetLineTypeID(oResManager.GetString("DrillHole"))
        Dim CID As Integer
        CID = GetConnectionTypeID(ConnectionTypeIntName)
        Dim Command As String
        'Select command selects DISTINCT instead of only Select
        Command = "SELECT distinct InternalName,DisplayName,PropertyDataType,DisplayProperty,UnitCategory FROM ConnectionProperty,LinkedPhysicalConnectionModelProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionProperty.PropertyId = LinkedPhysicalConnectionModelProperties.PropertyID and LinkedPhysicalConnectionModelProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & CID & " and LinkedConnectionLineWithLineType.LineTypeID=" & DrillHoleTypeID & ""
        ' The DataTable is named "ConnectionModelPropertiesInternal"; the PropertySpec building
        ' below matches the Pipe version.
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(Command, "ConnectionModelPropertiesInternal")
        Dim Props As Properties
        Props = New Properties
        For i = 0 To dt.Rows.Count - 1
            Dim PropSpec As PropertySpec
            PropSpec = New PropertySpec
            PropSpec.InternalName = dt.Rows(i).Item("InternalName")
            PropSpec.Name = dt.Rows(i).Item("DisplayName")
            PropSpec.Displayable = dt.Rows(i).Item("DisplayProperty")
            PropSpec.Datatype = dt.Rows(i).Item("PropertyDataType")
            'Return unit category value from the current command.
            PropSpec.UnitCategory = dt.Rows(i).Item("UnitCategory")
            PropSpec.Visible = False
            PropSpec.Value = String.Empty
            Props.AddProperty(PropSpec)
            PropSpec = Nothing
        Next
        Return Props
    End Function

    ''' <summary>
    ''' Design-property counterpart for the DrillHole line type, joining ConnectionDesignProperty
    ''' and its link table in place of the model tables.
    ''' </summary>
    Public Function GetConnectionDesignPropertiesForAppsInternal(ByVal ConnectionTypeIntName As String, ByVal unitType As Utilities.EnumUnitType) As Properties
        Dim DrillHoleTypeID As Integer
        DrillHoleTypeID = GetLineTypeID(oResManager.GetString("DrillHole"))
        Dim CID As Integer
        CID = GetConnectionTypeID(ConnectionTypeIntName)
        Dim Command As String
        'Select command selects DISTINCT instead of only Select
        Command = "SELECT distinct InternalName,DisplayName,PropertyDataType,DisplayProperty,UnitCategory FROM ConnectionDesignProperty,LinkedPhysicalConnectionDesignProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionDesignProperty.PropertyId = LinkedPhysicalConnectionDesignProperties.PropertyID and LinkedPhysicalConnectionDesignProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & CID & " and LinkedConnectionLineWithLineType.LineTypeID=" & DrillHoleTypeID & ""
        ' Rows map to PropertySpec the same way as in the model variants: hidden, with an empty
        ' value and the unit category taken from the query.
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(Command, "ConnectionDesignPropertiesInternal")
        Dim Props As Properties
        Props = New Properties
        For i = 0 To dt.Rows.Count - 1
            Dim PropSpec As PropertySpec
            PropSpec = New PropertySpec
            PropSpec.InternalName = dt.Rows(i).Item("InternalName")
            PropSpec.Name = dt.Rows(i).Item("DisplayName")
            PropSpec.Displayable = dt.Rows(i).Item("DisplayProperty")
            PropSpec.Datatype = dt.Rows(i).Item("PropertyDataType")
            'Return unit category value from the current command.
            PropSpec.UnitCategory = dt.Rows(i).Item("UnitCategory")
            PropSpec.Visible = False
            PropSpec.Value = String.Empty
            Props.AddProperty(PropSpec)
            PropSpec = Nothing
        Next
        Return Props
    End Function
    ''' <summary>
    ''' Design-property counterpart for the Pipe line type, with the same joins as the DrillHole
    ''' version.
    ''' </summary>
    Public Function GetConnectionDesignPropertiesForAppsExternal(ByVal ConnectionTypeIntName As String, ByVal unitType As Utilities.EnumUnitType) As Properties
        Dim PipeTypeID As Integer
        PipeTypeID = GetLineTypeID(oResManager.GetString("Pipe"))
        Dim CID As Integer
        CID = GetConnectionTypeID(ConnectionTypeIntName)
        Dim Command As String
        'Select command selects DISTINCT instead of only Select
        Command = "SELECT distinct InternalName,DisplayName,PropertyDataType,DisplayProperty,UnitCategory FROM ConnectionDesignProperty,LinkedPhysicalConnectionDesignProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionDesignProperty.PropertyId = LinkedPhysicalConnectionDesignProperties.PropertyID and LinkedPhysicalConnectionDesignProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & CID & " and LinkedConnectionLineWithLineType.LineTypeID=" & PipeTypeID & ""
        ' Each returned spec is hidden and empty, and the loop adds them in the order the query
        ' returns rows.
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(Command, "ConnectionDesignPropertiesExternal")
        Dim Props As Properties
        Props = New Properties
        For i = 0 To dt.Rows.Count - 1
            Dim PropSpec As PropertySpec
            PropSpec = New PropertySpec
            PropSpec.InternalName = dt.Rows(i).Item("InternalName")
            PropSpec.Name = dt.Rows(i).Item("DisplayName")
            PropSpec.Displayable = dt.Rows(i).Item("DisplayProperty")
            PropSpec.Datatype = dt.Rows(i).Item("PropertyDataType")
            'Return unit category value from the current command.
            PropSpec.UnitCategory = dt.Rows(i).Item("UnitCategory")
            PropSpec.Visible = False
            PropSpec.Value = String.Empty
            Props.AddProperty(PropSpec)
            PropSpec = Nothing
        Next
        Return Props
    End Function
    ''' <summary>
    ''' Returns the PropertyID, InternalName and DisplayName of display properties linked to the
    ''' DrillHole line type for one connection type. Unlike the Properties-building methods, it
    ''' takes the connection type ID directly rather than an internal name and returns the DataTable
    ''' as it is.
    ''' </summary>
    Public Function GetConnectionLinkedDisplayPropertiesInternal(ConnID As Integer) As DataTable
        Dim DrillHoleTypeID As Integer
        DrillHoleTypeID = GetLineTypeID(oResManager.GetString("DrillHole"))
        Dim sCommand As String
        ' ConnID goes straight into the ConnectionTypeID condition, so an ID with no matching link
        ' rows yields an empty table.
        sCommand = "SELECT distinct ConnectionDisplayProperties.PropertyID,ConnectionDisplayProperties.InternalName,ConnectionDisplayProperties.DisplayName FROM ConnectionDisplayProperties,LinkedPhysicalConnectionDisplayProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionDisplayProperties.PropertyId = LinkedPhysicalConnectionDisplayProperties.PropertyID and LinkedPhysicalConnectionDisplayProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & ConnID & " and LinkedConnectionLineWithLineType.LineTypeID=" & DrillHoleTypeID & ""
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionDisplayPropertiesInternal")
    End Function
    ''' <summary>
    ''' Same as GetConnectionLinkedDisplayPropertiesInternal, for the Pipe line type.
    ''' </summary>
    Public Function GetConnectionLinkedDisplayPropertiesExternal(ConnID As Integer) As DataTable
        Dim PipeTypeID As Integer
        PipeTypeID = GetLineTypeID(oResManager.GetString("Pipe"))
        Dim sCommand As String
        ' PropertyID is qualified with ConnectionDisplayProperties because its link table, joined
        ' here on that column, has a PropertyID column too.
        sCommand = "SELECT distinct ConnectionDisplayProperties.PropertyID,ConnectionDisplayProperties.InternalName,ConnectionDisplayProperties.DisplayName FROM ConnectionDisplayProperties,LinkedPhysicalConnectionDisplayProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionDisplayProperties.PropertyId = LinkedPhysicalConnectionDisplayProperties.PropertyID and LinkedPhysicalConnectionDisplayProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & ConnID & " and LinkedConnectionLineWithLineType.LineTypeID=" & PipeTypeID & ""
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionDisplayPropertiesExternal")
    End Function
    ''' <summary>
    ''' Model properties of one connection type on the Wire line type, built into hidden, empty
    ''' PropertySpec entries like the Pipe and DrillHole versions.
    ''' </summary>
    Public Function GetConnectionModelPropertiesForAppsElectrical(ByVal ConnectionTypeIntName As String, ByVal unitType As Utilities.EnumUnitType) As Properties
        Dim WireTypeID As Integer
        WireTypeID = GetLineTypeID(oResManager.GetString("Wire"))
        Dim CID As Integer
        CID = GetConnectionTypeID(ConnectionTypeIntName)
        Dim Command As String
        'Select command selects DISTINCT instead of only Select
        Command = "SELECT distinct InternalName,DisplayName,PropertyDataType,DisplayProperty,UnitCategory FROM ConnectionProperty,LinkedPhysicalConnectionModelProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionProperty.PropertyId = LinkedPhysicalConnectionModelProperties.PropertyID and LinkedPhysicalConnectionModelProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & CID & " and LinkedConnectionLineWithLineType.LineTypeID=" & WireTypeID & ""
        ' This DataTable has the same name, "ConnectionModelPropertiesElectrical", as the one from
        ' GetConnectionModelPropertiesElectrical. Here, though, the rows are limited to one
        ' connection type and carry the full column set.
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(Command, "ConnectionModelPropertiesElectrical")
        Dim Props As Properties
        Props = New Properties
        For i = 0 To dt.Rows.Count - 1
            Dim PropSpec As PropertySpec
            PropSpec = New PropertySpec
            PropSpec.InternalName = dt.Rows(i).Item("InternalName")
            PropSpec.Name = dt.Rows(i).Item("DisplayName")
            PropSpec.Displayable = dt.Rows(i).Item("DisplayProperty")
            PropSpec.Datatype = dt.Rows(i).Item("PropertyDataType")
            'Return unit category value from the current command.
            PropSpec.UnitCategory = dt.Rows(i).Item("UnitCategory")
            PropSpec.Visible = False
            PropSpec.Value = String.Empty
            Props.AddProperty(PropSpec)
            PropSpec = Nothing
        Next
        Return Props
    End Function
    ''' <summary>
    ''' Design properties of one connection type on the Wire line type, converted to PropertySpec
    ''' entries in the same way.
    ''' </summary>
    Public Function GetConnectionDesignPropertiesForAppsNewElectrical(ByVal ConnectionTypeIntName As String, ByVal unitType As Utilities.EnumUnitType) As Properties
        Dim WireTypeID As Integer
        WireTypeID = GetLineTypeID(oResManager.GetString("Wire"))
        Dim CID As Integer
        CID = GetConnectionTypeID(ConnectionTypeIntName)
        Dim Command As String
        'Select command selects DISTINCT instead of only Select
        Command = "SELECT distinct InternalName,DisplayName,PropertyDataType,DisplayProperty,UnitCategory FROM ConnectionDesignProperty,LinkedPhysicalConnectionDesignProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionDesignProperty.PropertyId = LinkedPhysicalConnectionDesignProperties.PropertyID and LinkedPhysicalConnectionDesignProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & CID & " and LinkedConnectionLineWithLineType.LineTypeID=" & WireTypeID & ""
        ' The loop below repeats the mapping used by every Properties-returning method in this
        ' file. A new column read here would need adding to each copy to keep them consistent.
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(Command, "ConnectionDesignPropertiesElectrical")
        Dim Props As Properties
        Props = New Properties
        For i = 0 To dt.Rows.Count - 1
            Dim PropSpec As PropertySpec
            PropSpec = New PropertySpec
            PropSpec.InternalName = dt.Rows(i).Item("InternalName")
            PropSpec.Name = dt.Rows(i).Item("DisplayName")
            PropSpec.Displayable = dt.Rows(i).Item("DisplayProperty")
            PropSpec.Datatype = dt.Rows(i).Item("PropertyDataType")
            'Return unit category value from the current command.
            PropSpec.UnitCategory = dt.Rows(i).Item("UnitCategory")
            PropSpec.Visible = False
            PropSpec.Value = String.Empty
            Props.AddProperty(PropSpec)
            PropSpec = Nothing
        Next
        Return Props
    End Function
    ''' <summary>
    ''' Display properties linked to the Wire line type for the connection type whose ID is ConnID,
    ''' returned as a DataTable of PropertyID, InternalName and DisplayName.
    ''' </summary>
    Public Function GetConnectionLinkedDisplayPropertiesNewElectrical(ConnID As Integer) As DataTable
        Dim WireTypeID As Integer
        WireTypeID = GetLineTypeID(oResManager.GetString("Wire"))
        Dim sCommand As String
        ' Same joins as the DrillHole and Pipe display queries, differing only in the line type ID
        ' compared at the end.
        sCommand = "SELECT distinct ConnectionDisplayProperties.PropertyID,ConnectionDisplayProperties.InternalName,ConnectionDisplayProperties.DisplayName FROM ConnectionDisplayProperties,LinkedPhysicalConnectionDisplayProperties,LinkedConnectionLineWithLineType" & " WHERE ConnectionDisplayProperties.PropertyId = LinkedPhysicalConnectionDisplayProperties.PropertyID and LinkedPhysicalConnectionDisplayProperties.LineTypeID=LinkedConnectionLineWithLineType.LineTypeID and LinkedConnectionLineWithLineType.ConnectionTypeID=" & ConnID & " and LinkedConnectionLineWithLineType.LineTypeID=" & WireTypeID & ""
        Return FillUsingAdapterAndReturnDataTable(sCommand, "ConnectionDisplayPropertiesElectrical")
    End Function


End Class
