' Reads and writes connection-line property definitions in an OLE DB database through the shared
' connection oConn, and converts tables of stored values into display units. Most writes build one
' SQL statement and pass it to TransactedCommandExicuteNonQuery, which wraps it in its own
' transaction and reports success as a Boolean. The Get…Properties methods first resolve a
' connection type's internal name to its ID, then join a property table with its link table and
' turn each row into a PropertySpec. The unit helpers ask mvarHyDrawGenData for default units,
' precisions and conversion factors, and the Change…ToCurntUnit routines apply those factors to
' DataTable rows in place. UpdateDataBaseForConnectionLineProps adds five properties and three
' tables inside one transaction, and AddNewIDODAndOtherProperties then links those five properties
' to every connection type.
Imports System.Data.OleDb
Imports HyDrawSystem
Imports HyDrawSystem.Utilities
Imports VestLocalization

Partial Public Class ConnectionLineData
    Implements IDisposable
#Region " Class Member Declarations "
#End Region

#Region "Insert Properties Methods"
    ''' <summary>
    ''' Inserts the design property.
    ''' </summary>
    ''' <param name="DisplayName">Display Name.</param>
    ''' <param name="dataType">DataType Type.</param>
    ''' <param name="UnitcategoryID">UnitCategory ID.</param>
    ''' <param name="isDisplay">if set to <c>true</c> [is display].</param>
    ''' <returns>Booleand Value. return True on Success</returns>
    ''' <remarks></remarks>
    Function InsertDesignProperty(ByVal DisplayName As String, ByVal dataType As Integer, ByVal UnitcategoryID As Integer, ByVal isDisplay As Boolean) As Boolean
        ' "&" binds more loosely than "+", so the number is computed before it is joined to the
        ' text: if GetMaxPropertyID returns 7, the new internal name is "DesignProperty8".
        Dim InternalName As String = "DesignProperty" & GetMaxPropertyID() + 1
        ' Column order in the insert must match the value order below: internal name, display
        ' name, data type, unit category, then the display flag as rendered by GetBooleanValue.
        Dim SqlStr As String = "Insert Into ConnectionDesignProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty) Values(" & _
        AddQuotes(InternalName) & _
        "," & AddQuotes(DisplayName) & _
        "," & dataType & _
        "," & UnitcategoryID & _
        "," & GetBooleanValue(isDisplay) & ")"
        ' Runs in a transaction of its own, so the insert is committed before this returns True;
        ' False means the provider raised an OleDbException or no transaction could be started.
        Return (TransactedCommandExicuteNonQuery(SqlStr))
    End Function
#End Region

#Region "Delete Properties Methods"
    ''' <summary>
    ''' Deletes the property.
    ''' </summary>
    ''' <param name="DisplayName">Display Name.</param>
    ''' <returns>Boolean value. return True on success</returns>
    ''' <remarks></remarks>
    Function DeleteProperty(ByVal DisplayName As String) As Boolean
        ' Removes every ConnectionProperty row with this display name, not just the first one.
        ' This statement does not touch LinkConnectionProperty rows that refer to the removed
        ' properties.
        Dim SqlStr As String = "Delete From ConnectionProperty Where DisplayName = " & AddQuotes(DisplayName)
        Return (TransactedCommandExicuteNonQuery(SqlStr))
    End Function

    ''' <summary>
    ''' Deletes the design property.
    ''' </summary>
    ''' <param name="DisplayName">Display Name.</param>
    ''' <returns>Boolean value. return True on success</returns>
    ''' <remarks></remarks>
    Function DeleteDesignProperty(ByVal DisplayName As String) As Boolean
        ' Same rule as DeleteProperty, applied to ConnectionDesignProperty; any
        ' LinkConnectionDesignProperty rows are not touched here.
        Dim SqlStr As String = "Delete From ConnectionDesignProperty Where DisplayName = " & AddQuotes(DisplayName)
        Return (TransactedCommandExicuteNonQuery(SqlStr))
    End Function
#End Region

#Region "Update Properties Methods"
  
    ''' <summary>
    ''' Updates the property display name.
    ''' </summary>
    ''' <param name="internalName">Internal Name.</param>
    ''' <param name="displayName">Display Name.</param>
    ''' <returns>Boolean value. True on Success</returns>
    ''' <remarks></remarks>
    Function UpdatePropertyDisplayName(ByVal internalName As String, ByVal displayName As String) As Boolean
        ' The Set clause is added only when a display name is given, and the row is then matched
        ' by its internal name.
        Dim SqlStr As String = "Update ConnectionProperty Set "
        If displayName <> String.Empty Then
            ' Each single quote is doubled so the value stays inside one SQL string literal; for
            ' example O'Ring is sent as 'O''Ring'.
            SqlStr = SqlStr & "DisplayName = '" & Replace(displayName, "'", "''") & "' "
        End If
        ' The internal name is escaped the same way, because it is also written inside quotes.
        SqlStr = SqlStr & " Where InternalName = '" & Replace(internalName, "'", "''") & "'"
        Return (TransactedCommandExicuteNonQuery(SqlStr))
    End Function


    ''' <summary>
    ''' Updates the design property display name.
    ''' </summary>
    ''' <param name="internalName">Internal Name.</param>
    ''' <param name="displayName">Display Name.</param>
    ''' <returns>Boolean value. True on Success</returns>
    ''' <remarks></remarks>
    Function UpdateDesignPropertyDisplayName(ByVal internalName As String, ByVal displayName As String) As Boolean
        ' Mirrors UpdatePropertyDisplayName but targets ConnectionDesignProperty, matching the row
        ' on InternalName.
        Dim SqlStr As String = "Update ConnectionDesignProperty Set "
        If displayName <> String.Empty Then
            SqlStr = SqlStr & "DisplayName = '" & Replace(displayName, "'", "''") & "' "
        End If
        SqlStr = SqlStr & " Where InternalName = '" & Replace(internalName, "'", "''") & "'"
        Return (TransactedCommandExicuteNonQuery(SqlStr))
    End Function
#End Region

#Region "Connection Update Methods"
    ''' <summary>
    ''' Updates the line weight for all.
    ''' </summary>
    ''' <param name="LineWeight">lineWeight Double value </param>
    ''' <returns>Boolean value. True on Success</returns>
    ''' <remarks></remarks>
    Function UpdateLineWeightForAll(ByVal LineWeight As Double) As Boolean
        ' There is no Where clause, so every ConnectionType row gets the same weight. The Double
        ' is turned into text by Visual Basic's "&" conversion, which follows the current culture,
        ' and is sent as a quoted literal; for example 0.5 becomes '0.5' under an invariant-style
        ' culture.
        Dim SqlStr As String = "Update ConnectionType Set LineWeight  = '" & LineWeight & "'"
        Return (TransactedCommandExicuteNonQuery(SqlStr))
    End Function

    ''' <summary>
    ''' Updates the connection line.
    ''' </summary>
    ''' <param name="internalName">Internal Name.</param>
    ''' <param name="ConnectionName">Connection Name.</param>
    ''' <param name="colorStr">Color string.</param>
    ''' <param name="lineType">Line pattern.</param>
    ''' <param name="LineWeight">Line weight.</param>
    ''' <param name="LineLayer">Layer.</param>
    ''' <param name="ApplicationID">Application ID.</param>
    ''' <returns>Boolean value. True on Success</returns>
    ''' <remarks></remarks>
    Function UpdateConnectionLine(ByVal internalName As String, ByVal ConnectionName As String, ByVal colorStr As String, ByVal lineType As String, ByVal LineWeight As Double, ByVal LineLayer As String, Optional ByVal ApplicationID As Integer = 1) As Boolean
        ' Rewrites every editable column of the one ConnectionType row whose InternalName matches.
        ' ApplicationID is 1 unless the caller passes a value, and LineWeight is quoted in the
        ' same way as in UpdateLineWeightForAll.
        Dim SqlStr As String = "Update ConnectionType Set ConnectionType = " & AddQuotes(ConnectionName) & _
        ", Color = " & AddQuotes(colorStr) & _
        " , LinePattern = " & AddQuotes(lineType) & _
        " , LineWeight = '" & LineWeight & "'" & _
        " , Layer = " & AddQuotes(LineLayer) & _
        " , ApplicationID = " & ApplicationID & _
        " Where InternalName = " & AddQuotes(internalName)
        Return (TransactedCommandExicuteNonQuery(SqlStr))
    End Function
#End Region

#Region "LinkProperty to Connection Type"

    ''' <summary>
    ''' Links the property to a connection type.
    ''' </summary>
    ''' <param name="connTypeID">The conn type ID.</param>
    ''' <param name="propertyID">The property ID.</param>
    ''' <param name="SortKey">The sort key.</param>
    ''' <returns>Boolean Value. True on success</returns>
    ''' <remarks></remarks>
    Function LinkPropertytoConnectionType(ByVal connTypeID As Integer, ByVal propertyID As Integer, ByVal SortKey As Integer) As Boolean
        Dim sqlstr As String
        ' The three integers go straight into the Values list. SortKey decides where the property
        ' appears, because GetConnectionProperties orders its results by it.
        sqlstr = "Insert Into LinkConnectionProperty(ConnectionTypeId,PropertyID,SortKey) Values(" & connTypeID & "," & propertyID & "," & SortKey & ")"
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function

    ''' <summary>
    ''' Links the design property to a connection type.
    ''' </summary>
    ''' <param name="connTypeID">The conn type ID.</param>
    ''' <param name="propertyID">The property ID.</param>
    ''' <param name="SortKey">The sort key.</param>
    ''' <returns>Boolean Value. True on success</returns>
    ''' <remarks></remarks>
    Function LinkDesignPropertyToConnectionType(ByVal connTypeID As Integer, ByVal propertyID As Integer, ByVal SortKey As Integer) As Boolean
        Dim sqlstr As String
        ' Mirrors LinkPropertytoConnectionType for design properties;
        ' GetConnectionDesignProperties later reads these rows in SortKey order.
        sqlstr = "Insert Into LinkConnectionDesignProperty(ConnectionTypeId,PropertyID,SortKey) Values(" & connTypeID & "," & propertyID & "," & SortKey & ")"
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function

    ''' <summary>
    ''' Deletes the connection propertylink.
    ''' </summary>
    ''' <param name="connTypeID">The conn type ID.</param>
    ''' <param name="propertyID">The property ID.</param>
    ''' <returns>Boolean Value. True on success</returns>
    ''' <remarks></remarks>
    Function DeleteConnectionPropertylink(ByVal connTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim sqlstr As String
        ' Both keys must match. When no link row exists, ExecuteNonQuery affects zero rows without
        ' raising an error, so the method still returns True.
        sqlstr = "Delete From LinkConnectionProperty Where ConnectionTypeId = " & connTypeID & " and PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function

    ''' <summary>
    ''' Deletes the connection design propertylink.
    ''' </summary>
    ''' <param name="connTypeID">The conn type ID.</param>
    ''' <param name="propertyID">The property ID.</param>
    ''' <returns>Boolean Value. True on success</returns>
    ''' <remarks></remarks>
    Function DeleteConnectionDesignPropertylink(ByVal connTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim sqlstr As String
        ' Same two-key delete against LinkConnectionDesignProperty; a missing link also yields
        ' True.
        sqlstr = "Delete From LinkConnectionDesignProperty Where ConnectionTypeId = " & connTypeID & " and PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(sqlstr)
    End Function

#End Region

#Region "Private Methods for Property Set"
    ''' <summary>
    ''' This routine is used to execute the Non Query Command on the passed database.
    ''' </summary>
    ''' <param name="sqlCommandText">SQL Command String.</param>
    ''' <returns>Boolean value.</returns>
    ''' <remarks>The Procedure Returns True on successful execution.</remarks>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal oledbtrans As OleDbTransaction) As Boolean
        ' Runs the statement inside a transaction the caller owns and never commits or rolls it
        ' back; the caller must do that.
        Try
            Dim oleDbCmd As OleDbCommand
            ' The command always uses the class field oConn, so the transaction passed in must
            ' have been started on that same connection.
            oleDbCmd = New OleDbCommand(sqlCommandText, oConn)
            oleDbCmd.Transaction = oledbtrans
            oleDbCmd.ExecuteNonQuery()
            Return True
        Catch ex As System.Data.OleDb.OleDbException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This routine is used to execute the Non Query Command in its own transaction.
    ''' </summary>
    ''' <param name="sqlCommandText">SQL Command String.</param>
    ''' <returns>Boolean value. Returns True on successful execution.</returns>
    ''' <remarks></remarks>
    Private Function TransactedCommandExicuteNonQuery(ByVal sqlCommandText As String) As Boolean
        ' Every write method above goes through this overload, so each statement commits or fails
        ' on its own and earlier successful calls are never undone by a later failure.
        Dim oleDbCmd As OleDbCommand
        Dim oledbtrans As OleDbTransaction = Nothing
        Try
            ' Starting the transaction can fail, for example when oConn is not open; any exception
            ' here becomes False before a command is built.
            oledbtrans = oConn.BeginTransaction
        Catch ex As Exception
            Return False
        End Try
        Try
            oleDbCmd = New OleDbCommand(sqlCommandText, oConn)
            oleDbCmd.Transaction = oledbtrans
            oleDbCmd.ExecuteNonQuery()
            ' Commit comes only after ExecuteNonQuery returns. True therefore means the statement
            ' ran without a provider error, not that any row changed.
            oledbtrans.Commit()
            Return True
        Catch ex As System.Data.OleDb.OleDbException
            ' A provider error is rolled back before False is returned. Any other exception skips
            ' this rollback and goes to the caller after the Finally block runs.
            oledbtrans.Rollback()
            Return False
        Finally
            ' Runs on every path after the transaction exists, including after Return True, so the
            ' transaction object is never left open by this method.
            oledbtrans.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This routine is used to execute the Non Query Command on the passed database.
    ''' </summary>
    ''' <param name="sqlCommandText">SQL Command String.</param>
    ''' <returns>Boolean value. ReturnS True on successful execution.</returns>
    ''' <remarks></remarks>
    Private Function CommandExicuteNonQuery(ByVal sqlCommandText As String, ByVal oledbtrans As OleDbTransaction) As Boolean
        ' Body matches the two-argument TransactedCommandExicuteNonQuery.
        ' UpdateDataBaseForConnectionLineProps calls it so that several statements share one
        ' transaction that it commits or rolls back itself.
        Try
            Dim oleDbCmd As OleDbCommand
            oleDbCmd = New OleDbCommand(sqlCommandText, oConn)
            oleDbCmd.Transaction = oledbtrans
            oleDbCmd.ExecuteNonQuery()
            Return True
        Catch ex As System.Data.OleDb.OleDbException
            Return False
        End Try
    End Function

#End Region

#Region " GetConnection Methods"
#Region "Properties"
    ''' <summary>
    ''' Gets the connection properties.
    ''' </summary>
    ''' <param name="ConnectionTypeIntName">InternalName.</param>
    ''' <param name="unitType">Unit Type.</param>
    ''' <returns>Property Collection.</returns>
    ''' <remarks></remarks>
    Public Function GetConnectionProperties(ByVal ConnectionTypeIntName As String, ByVal unitType As EnumUnitType) As Properties
        ' Reads the link rows by numeric ID, so the internal name is first resolved through
        ' GetConnectionTypeID.
        Dim Connectiontypeid As Integer = GetConnectionTypeID(ConnectionTypeIntName)
        Dim sqlstr As String
        Dim ConnectionProps As Properties
        Dim i As Integer

        ' The comma join with the PropertyId match keeps only properties linked to this connection
        ' type, and ordering by sortkey gives the display order set by
        ' LinkPropertytoConnectionType and AddNewIDODAndOtherProperties.
        sqlstr = "SELECT InternalName, DisplayName,PropertyDataType, DisplayProperty, UnitCategory, SortKey " & _
                           "FROM ConnectionProperty, LinkConnectionProperty " & _
                                  "WHERE ConnectionProperty.PropertyId = LinkConnectionProperty.PropertyID " & _
                                  "and LinkConnectionProperty.ConnectionTypeId = " & Connectiontypeid & " " & _
                                  "order by sortkey"
        Dim propTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionProperties")
        ConnectionProps = New Properties


        ' When the type has no linked properties the loop does not run, and an empty Properties
        ' collection is returned.
        For i = 0 To propTable.Rows.Count - 1
            Dim ConnectionProp As PropertySpec
            ConnectionProp = New PropertySpec
            ' Column values are assigned from Object without explicit conversion, so each column's
            ' stored type must convert to the matching PropertySpec member.
            ConnectionProp.InternalName = propTable.Rows(i).Item("InternalName")
            ConnectionProp.Name = propTable.Rows(i).Item("DisplayName")
            ConnectionProp.Displayable = propTable.Rows(i).Item("DisplayProperty")
            ConnectionProp.Datatype = propTable.Rows(i).Item("PropertyDataType")
            ConnectionProp.UnitCategory = propTable.Rows(i).Item("UnitCategory")
            ' Every spec starts hidden with an empty Value; a caller has to set visibility and
            ' fill values later.
            ConnectionProp.Visible = False
            ' SortKey is converted to text and parsed, so a null or non-integer sort key in a row
            ' raises an exception here.
            ConnectionProp.SortKey = Integer.Parse(propTable.Rows(i).Item("SortKey"))
            ConnectionProp.Value = String.Empty
            ConnectionProps.AddProperty(ConnectionProp)
            ConnectionProp = Nothing
        Next
        ' Specs are added in the query's SortKey order, so the collection keeps that order when
        ' AddProperty appends.
        Return ConnectionProps
    End Function

    ''' <summary>
    ''' Gets the connection properties for apps.
    ''' </summary>
    ''' <param name="ConnectionTypeIntName">Name of the connection type int.</param>
    ''' <param name="unitType">Type of the unit.</param>
    ''' <returns>Properties.</returns>
    Public Function GetConnectionPropertiesForApps(ByVal ConnectionTypeIntName As String, ByVal unitType As EnumUnitType) As Properties
        ' Uses the same query and the same row mapping as GetConnectionProperties, so both return
        ' equal lists for the same connection type.
        Dim Connectiontypeid As Integer = GetConnectionTypeID(ConnectionTypeIntName)
        Dim sqlstr As String
        Dim ConnectionProps As Properties
        Dim i As Integer

        sqlstr = "SELECT InternalName, DisplayName,PropertyDataType, DisplayProperty, UnitCategory, SortKey " & _
                           "FROM ConnectionProperty, LinkConnectionProperty " & _
                                  "WHERE ConnectionProperty.PropertyId = LinkConnectionProperty.PropertyID " & _
                                  "and LinkConnectionProperty.ConnectionTypeId = " & Connectiontypeid & " " & _
                                  "order by sortkey"
        Dim propTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionProperties")
        ConnectionProps = New Properties

        For i = 0 To propTable.Rows.Count - 1
            Dim ConnectionProp As PropertySpec
            ConnectionProp = New PropertySpec
            ConnectionProp.InternalName = propTable.Rows(i).Item("InternalName")
            ConnectionProp.Name = propTable.Rows(i).Item("DisplayName")
            ConnectionProp.Displayable = propTable.Rows(i).Item("DisplayProperty")
            ConnectionProp.Datatype = propTable.Rows(i).Item("PropertyDataType")
            ConnectionProp.UnitCategory = propTable.Rows(i).Item("UnitCategory")
            ConnectionProp.Visible = False
            ConnectionProp.SortKey = Integer.Parse(propTable.Rows(i).Item("SortKey"))
            ConnectionProp.Value = String.Empty
            ConnectionProps.AddProperty(ConnectionProp)
            ConnectionProp = Nothing
        Next
        Return ConnectionProps
    End Function


#End Region

#Region "DesignProperties"
    ''' <summary>
    ''' Gets the connection design properties for apps.
    ''' </summary>
    ''' <param name="ConnectionTypeIntName">Name of the connection type int.</param>
    ''' <param name="UnitType">Type of the unit.</param>
    ''' <returns>Properties.</returns>
    Public Function GetConnectionDesignPropertiesForApps(ByVal ConnectionTypeIntName As String, ByVal UnitType As EnumUnitType) As Properties
        ' Reads design properties through LinkConnectionDesignProperty and keeps each display name
        ' exactly as stored, with no unit suffix.
        Dim Connectiontypeid As Integer = GetConnectionTypeID(ConnectionTypeIntName)
        Dim sqlstr As String
        Dim Props As Properties
        Dim i As Integer

        ' Same join shape as the plain property query, but over the design tables.
        sqlstr = "SELECT InternalName, DisplayName,PropertyDataType, DisplayProperty, UnitCategory, SortKey " & _
                           "FROM ConnectionDesignProperty, LinkConnectionDesignProperty " & _
                                  "WHERE ConnectionDesignProperty.PropertyId = LinkConnectionDesignProperty.PropertyID " & _
                                  "and LinkConnectionDesignProperty.ConnectionTypeId = " & Connectiontypeid & " " & _
                                  "order by sortkey"
        Dim propTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionDesignProperties")
        Props = New Properties
        For i = 0 To propTable.Rows.Count - 1
            Dim ConnectionDesignProp As PropertySpec
            ConnectionDesignProp = New PropertySpec
            ConnectionDesignProp.InternalName = propTable.Rows(i).Item("InternalName")
            ConnectionDesignProp.Name = propTable.Rows(i).Item("DisplayName")
            ConnectionDesignProp.Displayable = propTable.Rows(i).Item("DisplayProperty")
            ConnectionDesignProp.Datatype = propTable.Rows(i).Item("PropertyDataType")
            ConnectionDesignProp.UnitCategory = propTable.Rows(i).Item("UnitCategory")
            ConnectionDesignProp.Visible = False
            ConnectionDesignProp.SortKey = Integer.Parse(propTable.Rows(i).Item("SortKey"))
            ConnectionDesignProp.Value = String.Empty
            Props.AddProperty(ConnectionDesignProp)
            ConnectionDesignProp = Nothing
        Next
        Return Props
    End Function


    ''' <summary>
    ''' Gets the connection design properties.
    ''' </summary>
    ''' <param name="ConnectionTypeIntName">Name of the connection type int.</param>
    ''' <param name="UnitType">Unit Type.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetConnectionDesignProperties(ByVal ConnectionTypeIntName As String, ByVal UnitType As EnumUnitType) As Properties
        ' Unlike GetConnectionDesignPropertiesForApps, this version adds the default unit for
        ' UnitType to the names of design-number properties.
        Dim Connectiontypeid As Integer = GetConnectionTypeID(ConnectionTypeIntName)
        Dim sqlstr As String
        Dim Props As Properties
        Dim i As Integer
        Dim oPropertyUnit As Integer
      
        ' Same query as GetConnectionDesignPropertiesForApps; only the naming of rows below
        ' differs.
        sqlstr = "SELECT InternalName, DisplayName,PropertyDataType, DisplayProperty, UnitCategory, SortKey " & _
                           "FROM ConnectionDesignProperty, LinkConnectionDesignProperty " & _
                                  "WHERE ConnectionDesignProperty.PropertyId = LinkConnectionDesignProperty.PropertyID " & _
                                  "and LinkConnectionDesignProperty.ConnectionTypeId = " & Connectiontypeid & " " & _
                                  "order by sortkey"
        Dim propTable As DataTable = FillUsingAdapterAndReturnDataTable(sqlstr, "ConnectionDesignProperties")
        Props = New Properties
        For i = 0 To propTable.Rows.Count - 1
            Dim ConnectionDesignProp As PropertySpec
            ConnectionDesignProp = New PropertySpec
            ConnectionDesignProp.InternalName = propTable.Rows(i).Item("InternalName")
            ConnectionDesignProp.Name = propTable.Rows(i).Item("DisplayName")
            ConnectionDesignProp.Displayable = propTable.Rows(i).Item("DisplayProperty")
            ConnectionDesignProp.Datatype = propTable.Rows(i).Item("PropertyDataType")
            ConnectionDesignProp.UnitCategory = propTable.Rows(i).Item("UnitCategory")
            ' The unit suffix applies only to the Designnumber data type; every other type keeps
            ' its stored display name.
            If ConnectionDesignProp.Datatype = PropertySpec.EnumDataType.Designnumber Then
                oPropertyUnit = propTable.Rows(i).Item("UnitCategory")
                ' The unit is looked up from the row's own UnitCategory together with the
                ' requested unit system.
                Dim Defunit As String = mvarHyDrawGenData.GetDefaultUnit(oPropertyUnit, UnitType)
                ' A blank or all-space unit means there is nothing to show, so the bare name is
                ' kept rather than adding empty braces.
                If Defunit.Trim = String.Empty Then
                    ConnectionDesignProp.Name = propTable.Rows(i).Item("DisplayName")
                Else
                    ' For example, a display name "Flow" whose default unit is "l/min" becomes
                    ' "Flow {l/min}".
                    ConnectionDesignProp.Name = propTable.Rows(i).Item("DisplayName") & " {" & Defunit & "}"
                End If
            Else
                ConnectionDesignProp.Name = propTable.Rows(i).Item("DisplayName")
            End If
            ConnectionDesignProp.Visible = False
            ConnectionDesignProp.SortKey = Integer.Parse(propTable.Rows(i).Item("SortKey"))
            ConnectionDesignProp.Value = String.Empty
            Props.AddProperty(ConnectionDesignProp)
            ConnectionDesignProp = Nothing
        Next
        Return Props
    End Function
#End Region

#End Region

    ''' <summary>
    ''' Changes the line weight to curnt unit.
    ''' </summary>
    ''' <param name="oTempTable">Temp Table.</param>
    ''' <param name="UnitType">Unit Type.</param>
    ''' <remarks></remarks>
    Private Sub ChangeLineWeightToCurntUnit(ByRef oTempTable As DataTable, ByVal UnitType As EnumUnitType)
        Dim i As Integer
        Dim Precision As Integer
        ' The factor converts from the stored data unit to the default length unit of UnitType,
        ' and Precision is filled with the decimal places of that target unit.
        Dim factor As Double = GetDBUnitToCurntUnitConFactorForLength(mvarHyDrawGenData, Precision, UnitType)
        ' When the factor is exactly 1 the values already match and the rows are left untouched.
        If factor <> 1 Then
            For i = 0 To oTempTable.Rows.Count - 1
                ' The table must have a LineWeight column. Empty cells and text that does not
                ' parse as a Double are skipped, not treated as zero.
                If oTempTable.Rows(i).Item("LineWeight").ToString <> String.Empty Then
                    Dim lineWeight As Double
                    If Double.TryParse(oTempTable.Rows(i).Item("LineWeight").ToString, lineWeight) Then
                        ' A stored weight equal to 9999 is kept as it is and never scaled.
                        If lineWeight <> CType("9999", Double) Then
                            ' Rows are changed in place, so the caller's table sees the new
                            ' values. For example, with factor 10 and Precision 2, a weight of
                            ' 0.254 becomes 2.54.
                            oTempTable.Rows(i).Item("LineWeight") = Math.Round(lineWeight * factor, Precision)
                        End If
                    End If
                End If


            Next
        End If
    End Sub

    ''' <summary>
    ''' Changes the table values to curnt unit.
    ''' </summary>
    ''' <param name="oTempTable">Temp Table.</param>
    ''' <param name="UnitType">Unit Type.</param>
    ''' <remarks></remarks>
    Private Sub ChangeTableValuesToCurntUnit(ByRef oTempTable As DataTable, ByVal UnitType As EnumUnitType)

        Dim i, j, iColumns As Integer
        Dim Precision As Integer
        ' A Nothing table is accepted and left alone.
        If Not oTempTable Is Nothing Then
            iColumns = oTempTable.Columns.Count - 1

            For i = 0 To iColumns
                Dim columnName As String = oTempTable.Columns(i).ColumnName
                ' A column is converted only when its name matches the internal name of a
                ' ConnectionProperty whose type is "Number"; all other columns keep their values.
                If IsNumericProperty(mvarHyDrawGenData, columnName) Then

                    ' Each numeric column gets its own factor and precision from its property's
                    ' unit category, so Precision is reset for every column.
                    Dim factor As Double = GetDBUnitToCurntUnitConFactor(mvarHyDrawGenData, Precision, columnName, UnitType)
                    ' A factor of 1 means the column already matches, so its rows are not visited.
                    If factor <> 1 Then
                        For j = 0 To oTempTable.Rows.Count - 1
                            If oTempTable.Rows(j).Item(i).ToString <> String.Empty Then
                                Dim value As Double
                                ' Cells that are empty or not numeric are left unchanged; the
                                ' others are scaled and rounded to the column's precision, the
                                ' same way as line weights.
                                If Double.TryParse(oTempTable.Rows(j).Item(i).ToString, value) Then
                                    oTempTable.Rows(j).Item(i) = Math.Round(value * factor, Precision)
                                End If
                            End If


                        Next
                    End If

                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Gets the curnt unit to DB unit con factor.
    ''' </summary>
    ''' <param name="oHyDrawData">HyDraw Data.</param>
    ''' <param name="Precision">Precision value.</param>
    ''' <param name="PropertyName">Property Name.</param>
    ''' <param name="UnitType">Unit Type.</param>
    ''' <returns>Double Value.</returns>
    ''' <remarks></remarks>
    Private Function GetCurntUnitToDBUnitConFactor(ByVal oHyDrawData As HyDrawGenData, ByRef Precision As Integer, ByVal PropertyName As String, ByVal UnitType As EnumUnitType) As Double

        ' Converts the opposite way from GetDBUnitToCurntUnitConFactor: from the default unit of
        ' UnitType to the default unit of the current data unit system, both taken from the
        ' property's unit category in mvarHyDrawGenData.
        Dim dataUnit As EnumUnitType = mvarHyDrawGenData.GetCurrentDataUnitType
        Dim PropertyUnitCatID As Integer = GetPropertyUnitCategoryID(PropertyName)
        ' The source is the default unit of the property's category in the caller's unit system.
        Dim sourceUnitID As Integer = mvarHyDrawGenData.GetDefaultUnitID(PropertyUnitCatID, UnitType)
        ' The target is the default unit of the same category in the unit system the data is
        ' stored in.
        Dim targetUnitID As Integer = mvarHyDrawGenData.GetDefaultUnitID(PropertyUnitCatID, dataUnit)
        ' Precision comes from the target unit, because results of this conversion are written in
        ' data units.
        Precision = mvarHyDrawGenData.GetUnitPrecision(targetUnitID)
        Dim Factor As Double = mvarHyDrawGenData.GetUnitConversionFactor(sourceUnitID, targetUnitID)
        Return Factor
    End Function

    ''' <summary>
    ''' Gets the DB unit to curnt unit con factor.
    ''' </summary>
    ''' <param name="oHyDrawData">HyDraw Data.</param>
    ''' <param name="Precision">Precision Value.</param>
    ''' <param name="PropertyName">Property Name.</param>
    ''' <param name="UnitType">Unit Type.</param>
    ''' <returns>Double Value.</returns>
    ''' <remarks></remarks>
    Private Function GetDBUnitToCurntUnitConFactor(ByVal oHyDrawData As HyDrawGenData, ByRef Precision As Integer, ByVal PropertyName As String, ByVal UnitType As EnumUnitType) As Double

        ' Both unit IDs come from the property's unit category: one for the stored data unit
        ' system and one for the requested UnitType.
        Dim dataUnit As EnumUnitType = oHyDrawData.GetCurrentDataUnitType
        Dim PropertyUnitCatID As Integer = GetPropertyUnitCategoryID(PropertyName)
        Dim sourceUnitID As Integer = oHyDrawData.GetDefaultUnitID(PropertyUnitCatID, UnitType)
        Dim targetUnitID As Integer = oHyDrawData.GetDefaultUnitID(PropertyUnitCatID, dataUnit)
        ' Precision is taken from the UnitType unit, because values converted with this factor are
        ' shown in that unit.
        Precision = oHyDrawData.GetUnitPrecision(sourceUnitID)
        ' The unit IDs are passed in the reverse order used by GetCurntUnitToDBUnitConFactor, so
        ' multiplying a stored value by this factor gives the value in UnitType units.
        Dim Factor As Double = oHyDrawData.GetUnitConversionFactor(targetUnitID, sourceUnitID)
        Return Factor
    End Function

    ''' <summary>
    ''' Gets the Property DataType ID.
    ''' </summary>
    ''' <param name="InternalName">Internal Name.</param>
    ''' <returns>Integer value.</returns>
    ''' <remarks></remarks>
    Public Function GetPropertyDataTypeID(ByVal InternalName As String) As Integer
        ' Looks only in ConnectionProperty; the internal name has its quotes doubled because it is
        ' written inside a string literal.
        Dim SqlStr As String = "Select PropertyDataType From ConnectionProperty where InternalName ='" & Replace(InternalName, "'", "''") & "'"
        Return (GetIntegerValueUsingCommandExecuteScalar(SqlStr))
    End Function
    ''' <summary>
    ''' Gets the designProperty DataType ID.
    ''' </summary>
    ''' <param name="InternalName">Internal Name.</param>
    ''' <returns>Integer Value. </returns>
    ''' <remarks></remarks>
    Public Function GetDesignPropertyDataTypeID(ByVal InternalName As String) As Integer
        ' Same lookup against ConnectionDesignProperty, for design properties.
        Dim SqlStr As String = "Select PropertyDataType From ConnectionDesignProperty where InternalName ='" & Replace(InternalName, "'", "''") & "'"
        Return (GetIntegerValueUsingCommandExecuteScalar(SqlStr))
    End Function
    ''' <summary>
    ''' Determines whether [is numeric property] [the specified data hy draw].
    ''' </summary>
    ''' <param name="dataHyDraw">The data hy draw.</param>
    ''' <param name="InternalName">Internal Name.</param>
    ''' <returns>
    ''' <c>true</c> if [is numeric property] [the specified data hy draw]; otherwise, <c>false</c>.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function IsNumericProperty(ByRef dataHyDraw As HyDrawGenData, ByVal InternalName As String) As Boolean
        ' The comparison below lowers both sides, so "Number", "number" and "NUMBER" all count,
        ' while a different type name such as "Designnumber" does not.
        Dim propertyTypestr As String = "Number"
        Dim PropertyTypeID As Integer = GetPropertyDataTypeID(InternalName)

        ' The numeric type ID from the property table is mapped to its type name by dataHyDraw
        ' before the comparison.
        Dim PropertyType As String = dataHyDraw.GetPropertyTypeByID(PropertyTypeID)
        If PropertyType.ToLower = propertyTypestr.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Gets the DB unit to curnt unit con factor for length.
    ''' </summary>
    ''' <param name="oHyDrawData">HyDraw Data.</param>
    ''' <param name="Precision">Precision Value.</param>
    ''' <param name="UnitType">Unit Type.</param>
    ''' <returns>Double Value </returns>
    ''' <remarks></remarks>
    Private Function GetDBUnitToCurntUnitConFactorForLength(ByVal oHyDrawData As HyDrawGenData, ByRef Precision As Integer, ByVal UnitType As EnumUnitType) As Double

        ' Follows the same steps as GetDBUnitToCurntUnitConFactor, but the unit category is fixed
        ' to the one whose internal name is "Length" instead of being found from a property.
        Dim dataUnit As EnumUnitType = oHyDrawData.GetCurrentDataUnitType
        Dim PropertyUnitCatID As Integer = oHyDrawData.GetUnitCategoryIDByInterName("Length")
        Dim sourceUnitID As Integer = oHyDrawData.GetDefaultUnitID(PropertyUnitCatID, UnitType)
        Dim targetUnitID As Integer = oHyDrawData.GetDefaultUnitID(PropertyUnitCatID, dataUnit)
        ' Precision belongs to the UnitType length unit, so rounded line weights get that unit's
        ' decimal places.
        Precision = oHyDrawData.GetUnitPrecision(sourceUnitID)
        Dim Factor As Double = oHyDrawData.GetUnitConversionFactor(targetUnitID, sourceUnitID)
        Return Factor
    End Function

#Region "New Database Functionality for HyDraw 2"

    ''' <summary>
    ''' Adds five connection properties and three tables in one shared transaction: every statement
    ''' uses oleDbTrans, and the first failure rolls back and returns False, so a caller can only
    ''' see full success or False.
    ''' </summary>
    Public Function UpdateDataBaseForConnectionLineProps() As Boolean
        Dim internalName As String = "NominalSize"
        Dim DisplayName As String = oResManager.GetString("NominalSize")
        Dim propType As Integer = EnumPropertyDataType.Number
        Dim unitCategoryID As Integer = 29
        ' The five existence checks run before the transaction starts, so each insert below
        ' depends only on what was already stored when the method began.
        Dim isNominal As Boolean = isPropertyExistsByInternalName("NominalSize")
        Dim isID As Boolean = isPropertyExistsByInternalName("ID")
        Dim isOD As Boolean = isPropertyExistsByInternalName("OD")
        Dim isWT As Boolean = isPropertyExistsByInternalName("WallThickness")
        Dim isMaterial As Boolean = isPropertyExistsByInternalName("Material")
        Dim oleDbTrans As OleDbTransaction = Nothing
        Dim sqlstr As String
        ' If no transaction can be started, the method returns False before it writes anything.
        Try
            oleDbTrans = oConn.BeginTransaction
        Catch ex As Exception
            Return False
        End Try

        '--------------------------Nominal Size------------------------------------------------
        If isNominal = False Then
            ' Nominal Size is stored as text with unit category 0; the Number type and category 29
            ' set above are used only for the ID, OD and WallThickness rows.
            propType = EnumPropertyDataType.Text
            unitCategoryID = 0
            internalName = "NominalSize"
            DisplayName = oResManager.GetString("NominalSize")
            ' Each added property is inserted hidden (DisplayProperty False), not editable
            ' (AllowEdit False) and mandatory (MandatoryItem True).
            sqlstr = "Insert Into ConnectionProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty, AllowEdit,MandatoryItem) Values(" & AddQuotes(internalName) & _
              "," & AddQuotes(DisplayName) & "," & propType & "," & unitCategoryID & "," & GetBooleanValue(False) & "," & GetBooleanValue(False) & "," & GetBooleanValue(True) & ")"
            ' CommandExicuteNonQuery neither commits nor rolls back, so this method rolls back and
            ' disposes the shared transaction itself on failure.
            If CommandExicuteNonQuery(sqlstr, oleDbTrans) = False Then
                oleDbTrans.Rollback()
                oleDbTrans.Dispose()
                Return False
            End If
        End If

        '-------------------------End Nominal Size------------------------------------------------
        '--------------------------ID------------------------------------------------
        propType = EnumPropertyDataType.Number
        ' ID, OD and WallThickness are numeric and share unit category 29, so these two values are
        ' reset here after the Nominal Size branch may have changed them.
        unitCategoryID = 29
        ' Only a missing property is inserted, so running again after a successful run adds no
        ' second ID row.
        If isID = False Then
            internalName = "ID"
            DisplayName = oResManager.GetString("ID")
            sqlstr = "Insert Into ConnectionProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty, AllowEdit,MandatoryItem) Values(" & AddQuotes(internalName) & _
              "," & AddQuotes(DisplayName) & "," & propType & "," & unitCategoryID & "," & GetBooleanValue(False) & "," & GetBooleanValue(False) & "," & GetBooleanValue(True) & ")"
            If CommandExicuteNonQuery(sqlstr, oleDbTrans) = False Then
                oleDbTrans.Rollback()
                oleDbTrans.Dispose()
                Return False
            End If
        End If
        '-------------------------End ID------------------------------------------------
        '-------------------------OD------------------------------------------------
        If isOD = False Then
            ' Reuses the numeric type and category 29 set before the ID branch.
            internalName = "OD"
            DisplayName = oResManager.GetString("OD")
            sqlstr = "Insert Into ConnectionProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty, AllowEdit,MandatoryItem) Values(" & AddQuotes(internalName) & _
              "," & AddQuotes(DisplayName) & "," & propType & "," & unitCategoryID & "," & GetBooleanValue(False) & "," & GetBooleanValue(False) & "," & GetBooleanValue(True) & ")"
            If CommandExicuteNonQuery(sqlstr, oleDbTrans) = False Then
                oleDbTrans.Rollback()
                oleDbTrans.Dispose()
                Return False
            End If
        End If
        '-------------------------End OD------------------------------------------------
        '-------------------------WT------------------------------------------------
        If isWT = False Then
            ' Wall thickness is stored with the same numeric type and unit category as ID and OD.
            internalName = "WallThickness"
            DisplayName = oResManager.GetString("WallThickness")
            sqlstr = "Insert Into ConnectionProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty, AllowEdit,MandatoryItem) Values(" & AddQuotes(internalName) & _
              "," & AddQuotes(DisplayName) & "," & propType & "," & unitCategoryID & "," & GetBooleanValue(False) & "," & GetBooleanValue(False) & "," & GetBooleanValue(True) & ")"
            If CommandExicuteNonQuery(sqlstr, oleDbTrans) = False Then
                oleDbTrans.Rollback()
                oleDbTrans.Dispose()
                Return False
            End If
        End If
        '-------------------------End WT------------------------------------------------
        '--------------------------Material------------------------------------------------
        If isMaterial = False Then
            ' Material is text with category 0 again, like Nominal Size.
            propType = EnumPropertyDataType.Text
            unitCategoryID = 0
            internalName = "Material"
            DisplayName = oResManager.GetString("Material")
            ' The insert uses the same column list and flags as the other four properties.
            sqlstr = "Insert Into ConnectionProperty(InternalName,DisplayName,PropertydataType,UnitCategory,DisplayProperty, AllowEdit,MandatoryItem) Values(" & AddQuotes(internalName) & _
              "," & AddQuotes(DisplayName) & "," & propType & "," & unitCategoryID & "," & GetBooleanValue(False) & "," & GetBooleanValue(False) & "," & GetBooleanValue(True) & ")"
            If CommandExicuteNonQuery(sqlstr, oleDbTrans) = False Then
                oleDbTrans.Rollback()
                oleDbTrans.Dispose()
                Return False
            End If
        End If


        '-------------------------End Material------------------------------------------------

        '------------------Create Tables For pipes N Tubes------------------------

        sqlstr = "CREATE TABLE PipesNTubes" _
                          & " (LineID " & GetDataType("COUNTER") & " CONSTRAINT PrimaryKey" _
                   & " PRIMARY KEY," _
                   & " LineTypeID " & GetDataType("long") & "," _
                   & "MaterialID " & GetDataType("long") & "," _
                   & " RatedPressure " & GetDataType("Double") & "," _
                   & " NominalSize " & GetDataType("TEXT(20)") & "," _
                   & "ID " & GetDataType("Double") & "," _
                   & "OD " & GetDataType("Double") & "," _
                   & "WallThickness " & GetDataType("Double") & ")"

        ' The CREATE TABLE statements run with no check for an existing table. If a table already
        ' exists the statement fails, and the whole method rolls back and returns False.
        If Not CommandExicuteNonQuery(sqlstr, oleDbTrans) Then
            oleDbTrans.Rollback()
            oleDbTrans.Dispose()
            Return False
        End If

        '------------------------------------End Pipes N Tubes------------------------------------------------
        '------------------Create Tables For PipeNTubeMaterial------------------------

        sqlstr = "CREATE TABLE PipeNTubeMaterial" _
                          & " (MaterialID " & GetDataType("COUNTER") & " CONSTRAINT PrimaryKey" _
                   & " PRIMARY KEY," _
                   & " Material " & GetDataType("TEXT(50)") & ")"

        ' Material names get a table of their own, keyed by a counter MaterialID. PipesNTubes
        ' above holds a MaterialID column with the same name.
        If Not CommandExicuteNonQuery(sqlstr, oleDbTrans) Then
            oleDbTrans.Rollback()
            oleDbTrans.Dispose()
            Return False
        End If

        '------------------------------------End PipeNTubeMaterial------------------------------------------------
        '------------------Create Tables For ConnectionLineType------------------------

        sqlstr = "CREATE TABLE ConnectionLineType" _
                          & " (LineTypeID " & GetDataType("COUNTER") & " CONSTRAINT PrimaryKey" _
                   & " PRIMARY KEY," _
                   & " LineType " & GetDataType("TEXT(20)") & ")"

        ' ConnectionLineType must be created before the two inserts below, which fill it with its
        ' starting rows.
        If Not CommandExicuteNonQuery(sqlstr, oleDbTrans) Then
            oleDbTrans.Rollback()
            oleDbTrans.Dispose()
            Return False
        End If
        '----------------------------------Pipe---------------------------------------------------
        sqlstr = " Insert into ConnectionLineType ( LineType) values('Pipe')"
        ' Pipe is inserted before Tube, so its LineTypeID is issued first by the COUNTER column.
        If Not CommandExicuteNonQuery(sqlstr, oleDbTrans) Then
            oleDbTrans.Rollback()
            oleDbTrans.Dispose()
            Return False
        End If
        '-----------------------------------Tube----------------------------------------------------------
        sqlstr = " Insert into ConnectionLineType ( LineType) values('Tube')"
        ' This is the last statement; once it succeeds, every step above has succeeded.
        If Not CommandExicuteNonQuery(sqlstr, oleDbTrans) Then
            oleDbTrans.Rollback()
            oleDbTrans.Dispose()
            Return False
        End If

        '------------------------------------End Tube------------------------------------------------
        '------------------------------------End ConnectionLineType------------------------------------------------
        oleDbTrans.Commit()
        ' Commit makes the inserts and tables permanent as one unit, and the transaction is then
        ' disposed.
        oleDbTrans.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' The five properties are found by the internal names that
    ''' UpdateDataBaseForConnectionLineProps inserts, so that method must have added them before
    ''' this runs.
    ''' </summary>
    Public Sub AddNewIDODAndOtherProperties()
        Dim nominalID As Integer = GetPropertyIDByInternalName("NominalSize")
        Dim IDPropertyID As Integer = GetPropertyIDByInternalName("ID")
        Dim ODPropertyID As Integer = GetPropertyIDByInternalName("OD")
        Dim WTPropertyID As Integer = GetPropertyIDByInternalName("WallThickness")
        Dim matPropertyID As Integer = GetPropertyIDByInternalName("Material")
        ' Every connection type returned by GetConnectionTypes receives the five links.
        Dim connTypesTable As DataTable = GetConnectionTypes()
        Dim connType As DataRow
        ' Each link is written through LinkPropertytoConnectionType and commits in its own
        ' transaction. A failed link leaves the links made before it in place, and its Boolean
        ' result is not checked.
        For Each connType In connTypesTable.Rows
            Dim connTypeID As Integer = connType.Item("ConnectionTypeID")
            ' New links are placed after the type's current highest sort key, so existing
            ' properties keep their order and the new ones follow.
            Dim maxSortKey As Short = GetMaxSortKey(connTypeID)
            ' For example, if the type's highest sort key is 6, the five properties get sort keys
            ' 7 through 11 in the order Nominal Size, ID, OD, WallThickness, Material.
            LinkPropertytoConnectionType(connTypeID, nominalID, maxSortKey + 1)
            LinkPropertytoConnectionType(connTypeID, IDPropertyID, maxSortKey + 2)
            LinkPropertytoConnectionType(connTypeID, ODPropertyID, maxSortKey + 3)
            LinkPropertytoConnectionType(connTypeID, WTPropertyID, maxSortKey + 4)
            LinkPropertytoConnectionType(connTypeID, matPropertyID, maxSortKey + 5)
        Next

    End Sub


#End Region


End Class
