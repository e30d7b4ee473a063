' Reads and edits connection-type metadata in an OLE DB database: the property lists attached to a
' connection type, the link tables that tie properties to connection types and to physical line
' types, and existence checks against PipesNTubes. Most methods build one SQL string and pass it
' to FillUsingAdapterAndReturnDataTable, TransactedCommandExicuteNonQuery or one of the
' ExecuteScalar helpers. A few run OleDbCommand or OleDbDataAdapter directly on oConn. Names are
' first turned into numeric ids through GetConnectionTypeID, GetLineTypeID or GetPTMaterialID, or
' through a nested SELECT, and localized labels such as "Line" and "Wire" come from oResManager.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports VestLocalization
Imports System.Globalization
Imports System.Math
Imports HyDrawSystem.Utilities
Imports HyDrawSystem

Partial Public Class ConnectionLineData : Implements System.IDisposable

    ' pipeline private variables

#Region "Connection Extended properties Handling"


    ''' <summary>
    ''' Get the Connection Design properties for the specified Connection Type
    ''' </summary>
    ''' <param name="ConnectionTypeIntName">connection Type</param>
    ''' <param name="UnitType">Unit Type</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetConnectionDesignPropertiesWCF(ByVal ConnectionTypeIntName As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.PropertySpec()
        ' Stays Nothing when the query returns no rows, so callers receive Nothing rather than an
        ' empty array and must test for it.
        Dim ConnectionProperty() As HyDrawSystem.PropertySpec = Nothing

        '' Get the connection type id of the connection
        Dim connectionID As Integer = Me.GetConnectionTypeID(ConnectionTypeIntName)
        ' Joins the design-property definitions to the link table for one connection type; ORDER
        ' BY sortkey makes the returned array follow SortKey order.
        Dim SqlString As String = "SELECT InternalName, DisplayName,PropertyDataType, DisplayProperty, UnitCategory, " & _
                                  "SortKey " & _
                                  "FROM ConnectionDesignProperty, LinkConnectionDesignProperty " & _
                                  "WHERE ConnectionDesignProperty.PropertyId = LinkConnectionDesignProperty.PropertyID and " & _
                                  "LinkConnectionDesignProperty.ConnectionTypeId = " & connectionID & " order by sortkey"

        ' The id is concatenated into the SQL, so the numeric value returned by
        ' GetConnectionTypeID is what ends up in the query.
        Dim propertyDataTable As DataTable = FillUsingAdapterAndReturnDataTable(SqlString, "ConnectionDesignProperties")
        Dim propCount As Short = 0

        ' Each row becomes one PropertySpec; Visible is False and Value is empty for every spec,
        ' so the caller has to fill in values and visibility.
        For rowLooper As Integer = 0 To propertyDataTable.Rows.Count - 1

            Dim connectionPropertySpec As New HyDrawSystem.PropertySpec

            connectionPropertySpec.InternalName = CStr(propertyDataTable.Rows(rowLooper)("InternalName"))
            connectionPropertySpec.Name = CStr(propertyDataTable.Rows(rowLooper)("DisplayName"))
            connectionPropertySpec.Displayable = CBool(propertyDataTable.Rows(rowLooper)("DisplayProperty"))
            connectionPropertySpec.Datatype = CType(CInt(propertyDataTable.Rows(rowLooper)("PropertyDataType")), HyDrawSystem.PropertySpec.EnumDataType)
            connectionPropertySpec.UnitCategory = CInt(propertyDataTable.Rows(rowLooper)("UnitCategory"))
            connectionPropertySpec.Visible = False
            ' SortKey goes through CStr and Integer.Parse, so a null or non-integer SortKey (for
            ' example "2.5") throws and aborts the whole call.
            connectionPropertySpec.SortKey = Integer.Parse(CStr(propertyDataTable.Rows(rowLooper)("SortKey")))
            connectionPropertySpec.Value = String.Empty
            ' The array grows by one slot per row and keeps earlier entries; after three rows it
            ' holds indexes 0 to 2 and propCount is 3. propCount is a Short.
            ReDim Preserve ConnectionProperty(propCount)
            ConnectionProperty(propCount) = connectionPropertySpec
            propCount = propCount + 1
            connectionPropertySpec = Nothing

        Next

        Return ConnectionProperty
    End Function

    ''' <summary>
    ''' Get the Connection Properties for the specified Connection Type
    ''' </summary>
    ''' <param name="ConnectionTypeIntName"></param>
    ''' <param name="unitType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetConnectionPropertiesWCF(ByVal ConnectionTypeIntName As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.PropertySpec()

        ' Same construction as GetConnectionDesignPropertiesWCF but over ConnectionProperty and
        ' LinkConnectionProperty; returns Nothing when the type has no linked properties.
        Dim ConnectionProperty() As HyDrawSystem.PropertySpec = Nothing
        '' Get the connection type id of the connection
        Dim connectionID As Integer = Me.GetConnectionTypeID(ConnectionTypeIntName)

        Dim SqlString As String = "SELECT InternalName, DisplayName,PropertyDataType, DisplayProperty, UnitCategory, SortKey " & _
                                  "FROM ConnectionProperty, LinkConnectionProperty " & _
                                  "WHERE ConnectionProperty.PropertyId = LinkConnectionProperty.PropertyID and " & _
                                  "LinkConnectionProperty.ConnectionTypeId = " & connectionID & " order by sortkey"

        Dim propertyDataTable As DataTable = FillUsingAdapterAndReturnDataTable(SqlString, "ConnectionProperties")
        Dim propCount As Short = 0
        For rowLooper As Integer = 0 To propertyDataTable.Rows.Count - 1

            Dim connectionPropertySpec As New HyDrawSystem.PropertySpec

            connectionPropertySpec.InternalName = CStr(propertyDataTable.Rows(rowLooper)("InternalName"))
            connectionPropertySpec.Name = CStr(propertyDataTable.Rows(rowLooper)("DisplayName"))
            connectionPropertySpec.Displayable = CBool(propertyDataTable.Rows(rowLooper)("DisplayProperty"))
            connectionPropertySpec.Datatype = CType(CInt(propertyDataTable.Rows(rowLooper)("PropertyDataType")), HyDrawSystem.PropertySpec.EnumDataType)
            connectionPropertySpec.UnitCategory = CInt(propertyDataTable.Rows(rowLooper)("UnitCategory"))
            connectionPropertySpec.Visible = False
            connectionPropertySpec.SortKey = Integer.Parse(CStr(propertyDataTable.Rows(rowLooper)("SortKey")))
            connectionPropertySpec.Value = String.Empty
            ReDim Preserve ConnectionProperty(propCount)
            ConnectionProperty(propCount) = connectionPropertySpec
            propCount = propCount + 1
            connectionPropertySpec = Nothing

        Next

        Return ConnectionProperty

    End Function

#End Region

    ''' <summary>
    ''' Resolves the property's data-type id, asks mvarHyDrawGenData for that type's name and
    ''' compares both sides lowercased, so "CURRENCY" and "currency" both give True.
    ''' </summary>
    Public Function IsPropertyCurencyType(ByVal InternalName As String) As Boolean
        Dim CurrencyType As String = "Currency"
        Dim propertyDataTypeid As Integer = GetPropertyDataTypeID(InternalName)
        If mvarHyDrawGenData.GetPropertyTypeByID(propertyDataTypeid).ToLower = CurrencyType.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts rows in ConnectionType, which is not the same as the highest id when ids have gaps:
    ''' ids 1, 2 and 5 give 3 here but 5 from GetMaxConnectionTypeID. The result is narrowed to
    ''' Short.
    ''' </summary>
    Private Function GetMaxConnection() As Short
        Dim sSql As String
        sSql = "Select count(*) from ConnectionType"
        Return GetIntegerValueUsingCommandExecuteScalar(sSql)
    End Function

    Private Function GetMaxConnectionTypeID() As Short
        Dim sSql As String
        sSql = "Select MAX(ConnectionTypeID) from ConnectionType"
        Return GetIntegerValueUsingCommandExecuteScalar(sSql)
    End Function

    ''' <summary>
    ''' Derives the next name from the InternalName of the row with the highest ConnectionTypeID and
    ''' returns it through both ByRef arguments.
    ''' </summary>
    Private Sub GetNewConnName(ByRef IntName As String, ByRef DispName As String)

        Dim connTypeName As String

        Dim sSql As String
        sSql = "select InternalName from connectiontype where connectiontypeID=(select max(connectionTypeID) from connectiontype)"
        connTypeName = GetStringValueUsingCommandExecuteScalar(sSql)

        ' Defaults that survive when anything inside the Try throws, because the Catch is empty.
        IntName = "Line6"
        DispName = "Line6"
        Try
            ' When the last name starts with the localized "Line" prefix, that prefix is stripped
            ' and the rest is treated as a number: "Line7" becomes 7 and the next name is "Line8".
            If connTypeName.StartsWith(oResManager.GetString("Line")) Then
                Dim RemovedStr As String = connTypeName.Replace(oResManager.GetString("Line"), "")
                ' Option Strict Off lets the string convert implicitly; a non-numeric remainder
                ' such as "LineA" throws, and the defaults from above are kept.
                Dim num As Integer = RemovedStr

                ' Addition binds tighter than &, so num + 1 is computed before concatenation.
                IntName = oResManager.GetString("Line") & num + 1
                DispName = oResManager.GetString("Line") & num + 1
            Else
                ' When the last name does not use the prefix, numbering restarts at 6; here the
                ' display name gets a trailing space and the internal name does not.
                IntName = oResManager.GetString("Line") & 6
                DispName = oResManager.GetString("Line") & 6 & " "
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Inserts a connection type with generated names and fixed drawing defaults (layer
    ''' ISO_LIN_PRE, color 255, Continuous pattern, line weight 9999, ApplicationID 1, editable),
    ''' then looks up the new id.
    ''' </summary>
    Public Function InsertConnectionType() As Short
        Dim sSql As String
        Dim IntName As String = String.Empty
        Dim DispName As String = String.Empty

        '' Get the new connection type name

        GetNewConnName(IntName, DispName)

        '' Generate the insertion sql statement

        sSql = "Insert Into ConnectionType(InternalName,ConnectionType,Layer,Color,LinePattern,LineWeight,ApplicationID,AllowEdit) " & _
               "Values(" & AddQuotes(IntName) & "," & AddQuotes(DispName) & "," & _
               "'ISO_LIN_PRE'," & 255 & ",'Continuous'," & 9999 & "," & _
               1 & "," & GetBooleanValue(True) & ")"

        ' The id is read back by InternalName, so the result depends on the generated name
        ' identifying exactly one row.
        If TransactedCommandExicuteNonQuery(sSql) = True Then
            Return GetConnectionTypeID(IntName)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Removes every model-property link for the connection type and returns the helper's success
    ''' flag.
    ''' </summary>
    Public Function DeleteConnectionPropertylink(ByVal connTypeID As Integer) As Boolean
        Dim sSQL As String
        sSQL = "Delete From LinkConnectionProperty Where ConnectionTypeId = " & connTypeID
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Removes every design-property link for the connection type.
    ''' </summary>
    Public Function DeleteConnectionDesignPropertylink(ByVal connTypeID As Integer) As Boolean
        Dim sSQL As String
        sSQL = "Delete From LinkConnectionDesignProperty Where ConnectionTypeId = " & connTypeID
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function
    ''' <summary>
    ''' Removes every display-property link for the connection type.
    ''' </summary>
    Public Function DeleteDisplayPropertyConnectionTypelink(ByVal connTypeID As Integer) As Boolean
        Dim sSQL As String
        sSQL = "Delete From LinkConnectionDisplayProperty Where ConnectionTypeID = " & connTypeID
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Removes only the ConnectionType row; the three link-table deletes above are separate calls
    ''' that target the same ConnectionTypeId.
    ''' </summary>
    Public Function DeleteConnectionType(ByVal connTypeID As Integer) As Boolean
        Dim sSQL As String
        sSQL = "Delete From ConnectionType Where ConnectionTypeId = " & connTypeID
        Return TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Returns the display names of model properties linked to a physical line type. The query does
    ''' not filter on DisplayProperty, so every linked property is returned.
    ''' </summary>
    Public Function GetDisplayableModelPropertiesUsedWith(ByVal LineTypeId As Integer) As DataTable
        Dim sSql As String
        Dim onlyDisplayed As Boolean

        onlyDisplayed = True
        sSql = "Select DisplayName From ConnectionProperty,LinkedPhysicalConnectionModelProperties " &
                 "where LinkedPhysicalConnectionModelProperties.PropertyID=ConnectionProperty.PropertyID " &
                 "and LinkedPhysicalConnectionModelProperties.LineTypeID = " & LineTypeId & ""

        Return FillUsingAdapterAndReturnDataTable(sSql, "DisplayableModelProperties")

    End Function

    ''' <summary>
    ''' Design-property counterpart of GetDisplayableModelPropertiesUsedWith, joining
    ''' ConnectionDesignProperty with its line-type link table.
    ''' </summary>
    Public Function GetDisplayableDesignPropertiesUsedWith(ByVal LineTypeId As Integer) As DataTable
        Dim sSql As String
        Dim onlyDisplayed As Boolean

        onlyDisplayed = True
        sSql = "Select DisplayName From ConnectionDesignProperty,LinkedPhysicalConnectionDesignProperties " &
                 "where LinkedPhysicalConnectionDesignProperties.PropertyID=ConnectionDesignProperty.PropertyID " &
                 "and LinkedPhysicalConnectionDesignProperties.LineTypeID = " & LineTypeId & ""

        Return FillUsingAdapterAndReturnDataTable(sSql, "DisplayableDesignProperties")

    End Function


    ''' <summary>
    ''' Adds one property-to-line-type link row; nothing here checks for an existing pair, so a
    ''' repeat call tries a second identical insert.
    ''' </summary>
    Public Function InsertLinkedPhysicalConnectionModelProperty(ByVal PropId As Integer, ByVal LineTypeId As Integer) As Boolean
        Dim sSQL As String
        sSQL = "Insert Into LinkedPhysicalConnectionModelProperties(PropertyID,LineTypeID) " & _
               "Values(" & PropId & "," & LineTypeId & ")"
        InsertLinkedPhysicalConnectionModelProperty = TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Same insert for the design-property link table.
    ''' </summary>
    Public Function InsertLinkedPhysicalConnectionDesignProperty(ByVal PropId As Integer, ByVal LineTypeId As Integer) As Boolean
        Dim sSQL As String
        sSQL = "Insert Into LinkedPhysicalConnectionDesignProperties(PropertyID,LineTypeID) " & _
               "Values(" & PropId & "," & LineTypeId & ")"
        InsertLinkedPhysicalConnectionDesignProperty = TransactedCommandExicuteNonQuery(sSQL)
    End Function


    ''' <summary>
    ''' Same insert for the display-property link table.
    ''' </summary>
    Public Function InsertLinkedPhysicalConnectionDisplayProperty(ByVal PropId As Integer, ByVal LineTypeId As Integer) As Boolean
        Dim sSQL As String
        sSQL = "Insert Into LinkedPhysicalConnectionDisplayProperties(PropertyID,LineTypeID) " & _
               "Values(" & PropId & "," & LineTypeId & ")"
        InsertLinkedPhysicalConnectionDisplayProperty = TransactedCommandExicuteNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Runs the command directly on oConn instead of through TransactedCommandExicuteNonQuery, so
    ''' oConn must already be open and failures surface as exceptions rather than a False result.
    ''' </summary>
    Public Sub DeleteLinkedPhysicalConnectionModelProperties(ByVal PropId As Integer)
        Dim sSQL As String
        Dim oCmd As OleDbCommand

        ' The column list after DELETE does not narrow anything; every row with this PropertyID is
        ' removed, whatever its LineTypeID.
        sSQL = "Delete PropertyID,LineTypeID From LinkedPhysicalConnectionModelProperties Where PropertyID = " & PropId & ""
        oCmd = New OleDbCommand(sSQL, oConn)
        oCmd.ExecuteNonQuery()
        oCmd = Nothing
    End Sub

    ''' <summary>
    ''' Same direct delete for design-property links of one property.
    ''' </summary>
    Public Sub DeleteLinkedPhysicalConnectionDesignProperties(ByVal PropId As Integer)
        Dim sSQL As String
        Dim oCmd As OleDbCommand

        sSQL = "Delete PropertyID,LineTypeID From LinkedPhysicalConnectionDesignProperties Where PropertyID = " & PropId & ""
        oCmd = New OleDbCommand(sSQL, oConn)
        oCmd.ExecuteNonQuery()
        oCmd = Nothing
    End Sub

    ''' <summary>
    ''' Same direct delete for display-property links of one property.
    ''' </summary>
    Public Sub DeleteLinkedPhysicalConnectionDisplayProperties(ByVal PropId As Integer)
        Dim sSQL As String
        Dim oCmd As OleDbCommand

        sSQL = "Delete PropertyID,LineTypeID From LinkedPhysicalConnectionDisplayProperties Where PropertyID = " & PropId & ""
        oCmd = New OleDbCommand(sSQL, oConn)
        oCmd.ExecuteNonQuery()
        oCmd = Nothing
    End Sub

    ''' <summary>
    ''' Matches on InternalName, so every ConnectionProperty row with that name is rewritten. The
    ''' text values go through AddQuotes and the numbers are concatenated as they are.
    ''' </summary>
    Public Function UpdateProperty(ByVal internalName As String, ByVal DisplayName As String, ByVal dataType As Integer, _
                                   ByVal UnitcategoryID As Integer, ByVal isDisplay As Boolean) As Boolean

        Dim sSQL As String

        sSQL = "Update ConnectionProperty Set " & _
               "DisplayName = " & AddQuotes(DisplayName) & "," & _
               " PropertydataType = " & dataType & "," & _
               "UnitCategory = " & UnitcategoryID & "," & _
               "DisplayProperty = " & GetBooleanValue(isDisplay) & " Where InternalName = " & AddQuotes(internalName)

        UpdateProperty = TransactedCommandExicuteNonQuery(sSQL)
    End Function
    ''' <summary>
    ''' Same update applied to ConnectionDesignProperty.
    ''' </summary>
    Public Function UpdateDesignProperty(ByVal internalName As String, ByVal DisplayName As String, ByVal dataType As Integer, _
                                  ByVal UnitcategoryID As Integer, ByVal isDisplay As Boolean) As Boolean

        Dim sSQL As String

        sSQL = "Update ConnectionDesignProperty Set " & _
               "DisplayName = " & AddQuotes(DisplayName) & "," & _
               " PropertydataType = " & dataType & "," & _
               "UnitCategory = " & UnitcategoryID & "," & _
               "DisplayProperty = " & GetBooleanValue(isDisplay) & " Where InternalName = " & AddQuotes(internalName)

        UpdateDesignProperty = TransactedCommandExicuteNonQuery(sSQL)
    End Function
    ''' <summary>
    ''' Fills its own DataTable with the line types linked to a model property. Any fill error is
    ''' swallowed and Nothing is returned, so callers must handle both Nothing and an empty table.
    ''' </summary>
    Public Function ReturnLineTypeID(ByVal PropId As Integer) As DataTable
        Dim sSql As String
        Dim returnDataTable As DataTable
        Dim oAdapter As OleDbDataAdapter

        sSql = "Select LineTypeID From LinkedPhysicalConnectionModelProperties Where PropertyID = " & PropId & ""

        returnDataTable = New DataTable
        oAdapter = New OleDbDataAdapter(sSql, Me.oConn)
        Try
            oAdapter.Fill(returnDataTable)
            Return returnDataTable
        Catch ex As Exception
            Return Nothing
        Finally
            oAdapter = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same lookup over the design-property link table, with the same Nothing-on-error result.
    ''' </summary>
    Public Function ReturnLineTypeIDDesign(ByVal PropId As Integer) As DataTable
        Dim sSql As String
        Dim returnDataTable As DataTable
        Dim oAdapter As OleDbDataAdapter

        sSql = "Select LineTypeID From LinkedPhysicalConnectionDesignProperties Where PropertyID = " & PropId & ""

        returnDataTable = New DataTable
        oAdapter = New OleDbDataAdapter(sSql, Me.oConn)
        Try
            oAdapter.Fill(returnDataTable)
            Return returnDataTable
        Catch ex As Exception
            Return Nothing
        Finally
            oAdapter = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same lookup over the display-property link table, with the same Nothing-on-error result.
    ''' </summary>
    Public Function ReturnLineTypeIDDisplay(ByVal PropId As Integer) As DataTable
        Dim sSql As String
        Dim returnDataTable As DataTable
        Dim oAdapter As OleDbDataAdapter

        sSql = "Select LineTypeID From LinkedPhysicalConnectionDisplayProperties Where PropertyID = " & PropId & ""

        returnDataTable = New DataTable
        oAdapter = New OleDbDataAdapter(sSql, Me.oConn)
        Try
            oAdapter.Fill(returnDataTable)
            Return returnDataTable
        Catch ex As Exception
            Return Nothing
        Finally
            oAdapter = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Single quotes are doubled before quoting, so a name like O'Ring is sent as 'O''Ring'.
    ''' </summary>
    Public Function GetDesignPropertyIDInternalName(ByVal InternalName As String) As Integer
        Dim sSql As String
        Dim PropertyID As Integer

        sSql = "Select PropertyID From ConnectionDesignProperty Where InternalName = '" & Replace(InternalName, "'", "''") & "'"

        PropertyID = GetIntegerValueUsingCommandExecuteScalar(sSql)
        Return PropertyID
    End Function

    ''' <summary>
    ''' DISTINCT covers both DisplayName and SortKey, so one name linked with two different sort
    ''' keys yields two rows; rows are ordered by the link table's SortKey.
    ''' </summary>
    Public Function GetConnectionTypeModelPropertiesTable(ByVal LineTypeID As Integer) As DataTable
        Dim sSql As String

        sSql = "Select DISTINCT ConnectionProperty.DisplayName,LinkedPhysicalConnectionModelProperties.SortKey " & _
               "from ConnectionProperty,LinkedPhysicalConnectionModelProperties " & _
               "where ConnectionProperty.PropertyID=LinkedPhysicalConnectionModelProperties.PropertyID " & _
               "and LinkedPhysicalConnectionModelProperties.LineTypeID =" & LineTypeID & " " & _
               "order by LinkedPhysicalConnectionModelProperties.SortKey"

        Return FillUsingAdapterAndReturnDataTable(sSql, "ConnectionTypeModelProperties")

    End Function

    ''' <summary>
    ''' Design counterpart of GetConnectionTypeModelPropertiesTable, with the same DISTINCT and
    ''' ordering rules.
    ''' </summary>
    Public Function GetConnectionTypeDesignPropertiesTable(ByVal LineTypeID As Integer) As DataTable
        Dim sSql As String

        sSql = "Select DISTINCT ConnectionDesignProperty.DisplayName,LinkedPhysicalConnectionDesignProperties.SortKey " & _
               "from ConnectionDesignProperty,LinkedPhysicalConnectionDesignProperties " & _
               "where ConnectionDesignProperty.PropertyID=LinkedPhysicalConnectionDesignProperties.PropertyID " & _
               "and LinkedPhysicalConnectionDesignProperties.LineTypeID =" & LineTypeID & " " & _
               "order by LinkedPhysicalConnectionDesignProperties.SortKey"

        Return FillUsingAdapterAndReturnDataTable(sSql, "ConnectionTypeDesignProperties")

    End Function


    ''' <summary>
    ''' Has no ORDER BY and no SortKey column, so row order is whatever the database returns.
    ''' </summary>
    Public Function GetConnectionTypeDisplayPropertiesTable(ByVal LineTypeID As Integer) As DataTable
        Dim sSql As String

        sSql = "Select DISTINCT ConnectionDisplayProperties.DisplayName " & _
               "from ConnectionDisplayProperties,LinkedPhysicalConnectionDisplayProperties " & _
               "where ConnectionDisplayProperties.PropertyID=LinkedPhysicalConnectionDisplayProperties.PropertyID " & _
               "and LinkedPhysicalConnectionDisplayProperties.LineTypeID =" & LineTypeID & ""

        Return FillUsingAdapterAndReturnDataTable(sSql, "ConnectionDisplayProperty")
    End Function

    ''' <summary>
    ''' Returns the model properties that are both linked to this connection type and linked to the
    ''' Wire line type. A property linked to the type but not to Wire is left out.
    ''' </summary>
    Public Function GetConnectionModelPropertiesTableElectrical(ByVal ConnectionTypeID As Integer) As DataTable
        Dim sSQL As String

        ' use the wire properties for any connection type
        Dim wireLineTypeID As Integer = GetLineTypeID(oResManager.GetString("Wire"))

        sSQL = "Select DisplayName from ConnectionProperty where PropertyID in " & _
               "(Select DISTINCT LinkConnectionProperty.PropertyID from " & _
               "LinkedPhysicalConnectionModelProperties,LinkConnectionProperty " & _
               "where LinkedPhysicalConnectionModelProperties.PropertyID=LinkConnectionProperty.PropertyID " & _
               "and LinkedPhysicalConnectionModelProperties.LineTypeID= " & wireLineTypeID & " " & _
               "and LinkConnectionProperty.ConnectionTypeId=" & ConnectionTypeID & ")"

        Return FillUsingAdapterAndReturnDataTable(sSQL, "ConnectionModelProperties")

    End Function

    ''' <summary>
    ''' Design-property version of the Wire-based intersection used in
    ''' GetConnectionModelPropertiesTableElectrical.
    ''' </summary>
    Public Function GetConnectionDesignPropertiesTableElectrical(ByVal ConnectionTypeID As Integer) As DataTable
        Dim sSQL As String

        Dim wireLineTypeID As Integer = GetLineTypeID(oResManager.GetString("Wire"))

        sSQL = "Select DisplayName from ConnectionDesignProperty where PropertyID in " & _
               "(Select DISTINCT LinkConnectionDesignProperty.PropertyID from " & _
               "LinkedPhysicalConnectionDesignProperties,LinkConnectionDesignProperty " & _
               "where LinkedPhysicalConnectionDesignProperties.PropertyID=LinkConnectionDesignProperty.PropertyID " & _
               "and LinkedPhysicalConnectionDesignProperties.LineTypeID= " & wireLineTypeID & " " & _
               "and LinkConnectionDesignProperty.ConnectionTypeId=" & ConnectionTypeID & ")"

        Return FillUsingAdapterAndReturnDataTable(sSQL, "ConnectionDesignProperties")

    End Function

    ''' <summary>
    ''' Display-property version of the same intersection, using LinkConnectionDisplayProperty and
    ''' the Wire line type.
    ''' </summary>
    Public Function GetConnectionDisplayPropertiesTableElectrical(ByVal ConnectionTypeID As Integer) As DataTable

        Dim sSQL As String

        Dim wireLineTypeID As Integer = GetLineTypeID(oResManager.GetString("Wire"))

        sSQL = "Select DisplayName from ConnectionDisplayProperties where PropertyID in " & _
               "(Select DISTINCT LinkConnectionDisplayProperty.PropertyID from " & _
               "LinkedPhysicalConnectionDisplayProperties,LinkConnectionDisplayProperty " & _
               "where LinkedPhysicalConnectionDisplayProperties.PropertyID=LinkConnectionDisplayProperty.PropertyID " & _
               "and LinkedPhysicalConnectionDisplayProperties.LineTypeID= " & wireLineTypeID & " " & _
               "and LinkConnectionDisplayProperty.ConnectionTypeId=" & ConnectionTypeID & ")"

        Return FillUsingAdapterAndReturnDataTable(sSQL, "ConnectionDisplayProperty")


    End Function

    ''' <summary>
    ''' Lists line types except the two whose LineType equals the localized "DrillHole" and "Wire"
    ''' strings; the match depends on the current resource language.
    ''' </summary>
    Public Function GetLineTypes1() As DataTable

        Dim sSql As String

        sSql = "Select LineType from ConnectionLineType where LineType not in" & _
               "('" & oResManager.GetString("DrillHole") & "','" & oResManager.GetString("Wire") & "')" & _
               ""
        Return FillUsingAdapterAndReturnDataTable(sSql, "LineTypes")

    End Function

    ''' <summary>
    ''' Looks up the model property ids linked to a line type, trying the name first as
    ''' LineTypeInternalName and then as LineType.
    ''' </summary>
    Public Function GetLinkedProperties(ByVal LineType As String)
        Dim sSql As String
        Dim lineTypeId As Integer
        Dim Dt As DataTable = New DataTable

        sSql = "Select PropertyID FROM LinkedPhysicalConnectionModelProperties"
        lineTypeId = 1

        If LineType <> String.Empty Then
            lineTypeId = GetLineTypeID(LineType)
        End If
        sSql = sSql & " where LineTypeID = "

        ' The nested SELECT resolves the line type id inside the query, so the name goes through
        ' AddQuotes rather than through GetLineTypeID.
        sSql = sSql & "(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" & AddQuotes(LineType) & ")"

        Dt = FillUsingAdapterAndReturnDataTable(sSql, "LinkedProperties")
        ' A call with a display name such as "Hose" finds nothing by internal name on the first
        ' query, so the column name is swapped and the query is run again.
        If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then
            sSql = sSql.Replace("LineTypeInternalName", "LineType")
            Dt = FillUsingAdapterAndReturnDataTable(sSql, "LinkedProperties")
        End If
        Return Dt

    End Function

    ''' <summary>
    ''' Returns the InternalName and MandatoryItem flag for one ConnectionProperty id, as a
    ''' DataTable typed as Object.
    ''' </summary>
    Public Function GetMandatoryProperties(ByVal PropertyID As Integer)
        Dim sSQL As String

        sSQL = "Select InternalName,MandatoryItem from ConnectionProperty where PropertyID=" & PropertyID & ""
        Return FillUsingAdapterAndReturnDataTable(sSQL, "MandatoryProperties")
    End Function

    ''' <summary>
    ''' Lists the model properties of a line type with their mandatory flag and unit category, using
    ''' the same internal-name-then-display-name fallback as GetLinkedProperties.
    ''' </summary>
    Public Function CheckMandatoryItems(ByVal LineType As String)
        Dim sSql As String
        Dim Dt As New DataTable
        ' The literal spans several source lines, so its line breaks and indentation become part
        ' of the SQL, where they act as whitespace.
        sSql = "Select InternalName,DisplayName,MandatoryItem,UnitCategory from LinkedPhysicalConnectionModelProperties,
                            ConnectionProperty where LinkedPhysicalConnectionModelProperties.PropertyID=ConnectionProperty.PropertyID
                            and LinkedPhysicalConnectionModelProperties.LineTypeID = "
        sSql = sSql & "(Select LineTypeID From ConnectionLineType where LineTypeInternalName =" & AddQuotes(LineType) & ")"
        ' Sorting by the link table's SortKey keeps the order the line type defines for its
        ' properties.
        sSql = sSql & " order by LinkedPhysicalConnectionModelProperties.SortKey"

        Dt = FillUsingAdapterAndReturnDataTable(sSql, "MandatoryItems")
        If Dt Is Nothing OrElse Dt.Rows.Count = 0 Then
            sSql = sSql.Replace("LineTypeInternalName", "LineType")
            Dt = FillUsingAdapterAndReturnDataTable(sSql, "MandatoryItems")
        End If
        Return Dt

    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket, so a]b becomes [a]]b].
    ''' </summary>
    Private Function QuoteIdentifier(ByVal name As String) As String
        Return "[" & Replace(name, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and Float style, which allows a decimal point and an
    ''' exponent but not thousands separators: "2.5" stays 2.5, "1e3" becomes 1000, and "2,5" fails
    ''' and is returned as the quoted text '2,5'.
    ''' </summary>
    Private Function ToNumericLiteral(ByVal value As String) As String
        Dim number As Decimal
        If Decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
            Return number.ToString(CultureInfo.InvariantCulture)
        End If
        Return "'" & Replace(value, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Reads the column named after the property from a table whose name is "TableName" plus the
    ''' property name; for "Length", that is [Length] from [TableNameLength] for the given LineID.
    ''' </summary>
    Public Function GetValueOfOtherProperties(ByVal InternalName As String, ByVal LineID As Integer)
        Dim sSql As String
        sSql = "Select " & QuoteIdentifier(InternalName) & " from " & QuoteIdentifier("TableName" & InternalName) & " where LineID=" & LineID & ""
        Dim resultpDT As Object
        resultpDT = GetValueUsingCommandExecuteScalar(sSql)
        Return resultpDT
    End Function
    ''' <summary>
    ''' Counts PipesNTubes rows that match line type, material, rated pressure and nominal size. The
    ''' way RatedPressure is compared depends on the current culture's decimal separator and on
    ''' UseSQLLibrary.
    ''' </summary>
    Public Function isPipeOrTubeExistMandatory(ByVal LineType As String, ByVal Material As String, ByVal RatedPressure As String, ByVal NominalSize As String)
        ' MaterialID is a String but is concatenated without quotes, so it must hold numeric text
        ' for the query to parse.
        Dim MaterialID As String = GetPTMaterialID(Material)
        Dim LineTypeID As Integer = GetLineTypeID(LineType)
        Dim resultpDT As Object
        Dim sqlString As String = String.Empty
        ' Checked first: in a comma culture with UseSQLLibrary set, "2,5" becomes "2.5" and is
        ' compared as the number 2.5.
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            RatedPressure = RatedPressure.Replace(",", ".")
            sqlString = "Select count (*) From PipesNTubes where LineTypeID =" & LineTypeID & " and MaterialID =" & MaterialID & " and RatedPressure =" & ToNumericLiteral(RatedPressure) & " and NominalSize =" & AddQuotes(NominalSize) & ""
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            RatedPressure = RatedPressure.Replace(".", ",")
            sqlString = "Select count (*) From PipesNTubes where LineTypeID =" & LineTypeID & " and MaterialID =" & MaterialID & " and CStr(RatedPressure) ='" & RatedPressure.Replace("'", "''") & "' and NominalSize =" & AddQuotes(NominalSize) & ""
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And RatedPressure.Contains(",") Then
            sqlString = "Select count (*) From PipesNTubes where LineTypeID =" & LineTypeID & " and MaterialID =" & MaterialID & " and RatedPressure ='" & RatedPressure.Replace("'", "''") & "' and NominalSize =" & AddQuotes(NominalSize) & ""
        Else
            sqlString = "Select count (*) From PipesNTubes where LineTypeID =" & LineTypeID & " and MaterialID =" & MaterialID & " and RatedPressure =" & ToNumericLiteral(RatedPressure) & " and NominalSize =" & AddQuotes(NominalSize) & ""
        End If
        ' The count query goes to GetBooleanValueUsingCommandExecuteScalar, and its result is
        ' returned as Object.
        resultpDT = GetBooleanValueUsingCommandExecuteScalar(sqlString)
        Return resultpDT
    End Function

    ''' <summary>
    ''' Hose variant of isPipeOrTubeExistMandatory: it uses the same PipesNTubes table and the same
    ''' culture-dependent pressure branches, but has no material filter.
    ''' </summary>
    Public Function isHoseExistMandatory(ByVal LineType As String, ByVal RatedPressure As String, ByVal NominalSize As String)
        'Get LineTypeID
        Dim LineTypeID As Integer = GetLineTypeID(LineType)
        Dim resultpDT As Object
        Dim sqlString As String = String.Empty
        ' Same branch order as the pipe check: the SQL-library comma case comes first, then any
        ' other comma culture, then a dot culture with a comma in the value, then the plain
        ' numeric case.
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," And UseSQLLibrary Then
            RatedPressure = RatedPressure.Replace(",", ".")
            sqlString = "Select count (*) From PipesNTubes where LineTypeID =" & LineTypeID & " and RatedPressure =" & ToNumericLiteral(RatedPressure) & " and NominalSize =" & AddQuotes(NominalSize) & ""
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "," Then
            RatedPressure = RatedPressure.Replace(".", ",")
            sqlString = "Select count (*) From PipesNTubes where LineTypeID =" & LineTypeID & " and CStr(RatedPressure) ='" & RatedPressure.Replace("'", "''") & "' and NominalSize =" & AddQuotes(NominalSize) & ""
        ElseIf System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." And RatedPressure.Contains(",") Then
            sqlString = "Select count (*) From PipesNTubes where LineTypeID =" & LineTypeID & " and RatedPressure ='" & RatedPressure.Replace("'", "''") & "' and NominalSize =" & AddQuotes(NominalSize) & ""
        Else
            sqlString = "Select count (*) From PipesNTubes where LineTypeID =" & LineTypeID & " and RatedPressure =" & ToNumericLiteral(RatedPressure) & " and NominalSize =" & AddQuotes(NominalSize) & ""
        End If
        ' Returns the Boolean helper's result for the count, as Object.
        resultpDT = GetBooleanValueUsingCommandExecuteScalar(sqlString)
        Return resultpDT
    End Function

End Class
