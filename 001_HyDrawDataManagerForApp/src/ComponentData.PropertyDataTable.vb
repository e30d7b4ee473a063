' Builds the model's property list as a DataTable, giving each property its display name, data
' type name, unit category and unit for the chosen unit system. When MiscFunctions.UseSQLLibrary
' is set, one joined query does all the work. Otherwise a plain Properties query is run, and names
' are filled in afterwards from lookup tables fetched through mvarHyDrawGenData. Each private
' helper builds ID-keyed dictionaries from a lookup table, adds new columns to the table it is
' given, and fills its rows in place. Because Columns.Add throws on a name that already exists,
' each helper can add a given column to a table only once.
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.ComponentModel

Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports HyDrawSystem.Utilities
Imports VestLocalization


Partial Public Class ComponentData
    Implements IDisposable

    ''' <summary>
    ''' unitType is a String that is compared with the number 1, so "1" selects imperial units and
    ''' any other numeric value selects metric. The non-SQL path passes the same value on as an
    ''' EnumUnitType.
    ''' </summary>
    Public Function GetModelPropertyDataTable(ByVal unitType As String) As Data.DataTable
        If MiscFunctions.UseSQLLibrary Then
            Dim strSql As String
            ' table1 pairs each property with its data type name using a comma (inner) join, so a
            ' property whose data type ID has no match is left out. table2 looks up the default
            ' unit of each property's category.
            strSql = "  Select table1.PropertyID , table1.DisplayName ,table1.PropertyDataType ,table2.Unit , table2.UnitCategory from"
            strSql = strSql & " (SELECT properties.PropertyID,properties.DisplayName , PropertyDataType.DisplayName as PropertyDataType "
            strSql = strSql & " from PropertyDataType , Properties where PropertyDataType.PropertyTypeID = Properties.PropertyDataType) table1 "
            ' The LEFT JOIN keeps properties that have no unit category; their Unit and
            ' UnitCategory come back as null.
            strSql = strSql & " LEFT JOIN "
            strSql = strSql & " (SELECT Properties.PropertyID , Unit.Unit  , UnitCategory.UnitCategory FROM Unit,  Unitcategory , Properties"
            ' For example, unitType "1" joins on UnitIDImperial and "2" joins on UnitIDMetric, so
            ' each category contributes only that system's default unit.
            If unitType = 1 Then
                strSql = strSql & " Where Unit.UnitId = Unitcategory.UnitIDImperial and "
            Else
                strSql = strSql & " Where Unit.UnitId = Unitcategory.UnitIDMetric and "
            End If
            strSql = strSql & "UnitCategory.UnitCategoryID = Properties.UnitCategory) table2 "
            strSql = strSql & " ON table1.PropertyID = table2.PropertyID "
            strSql = strSql & " order by table1.DisplayName "
            Return FillUsingAdapterAndReturnDataTable(strSql, "ModelProperty")
        Else

            ' This path returns a different set of columns: the raw PropertyDataTypeID and
            ' UnitCategoryID stay in the table next to the names added below.
            Dim strSql As String
            'Take the PropertyDataTypeID and UnitCategoryID from the Properties table
            'and translate them into property type, unit and unit category by using dictionaries
            strSql = "SELECT PropertyID, DisplayName, PropertyDataType as PropertyDataTypeID, UnitCategory AS UnitCategoryID" +
              " FROM Properties ORDER BY DisplayName"

            ' The aliases PropertyDataTypeID and UnitCategoryID are the exact column names that
            ' the two helpers called next read the IDs from.
            Dim oRetDt = Me.FillUsingAdapterAndReturnDataTable(strSql, "ModelProperty")

            'adding the property data type name
            AddPropertyDisplayNameToDataTable(oRetDt)

            AddUnitCatergoryAndUnitToDataTable(oRetDt, unitType)

            Return oRetDt
        End If

    End Function
#Region "Private Methods"
    ''' <summary>
    ''' Reads the integer ID from PropertyDataType and writes the type name into a new PropertyType
    ''' column. Rows whose ID is not in the lookup keep a null PropertyType. Every row needs a
    ''' non-null ID, because Field(Of Integer) cannot read DBNull.
    ''' </summary>
    Private Sub AddPropertyTypeToDataTable(ByRef dtProperties As DataTable)
        'Get the property data type for all Properties
        Dim dtPropertiesType As DataTable = mvarHyDrawGenData.GetPropertiesType()
        Dim dictProperties As New Dictionary(Of Integer, String)
        For Each dr As DataRow In dtPropertiesType.Rows
            ' Dictionary.Add throws if the lookup table repeats a PropertyTypeID.
            dictProperties.Add(Convert.ToInt32(dr("PropertyTypeID")), dr("PropertyType").ToString)
        Next
        Dim columnPropertyType As DataColumn = dtPropertiesType.Columns("PropertyType")
        dtProperties.Columns.Add("PropertyType", columnPropertyType.DataType)
        For Each dr As DataRow In dtProperties.Rows
            Dim nPropertyDataType As Integer = dr.Field(Of Integer)("PropertyDataType")
            If dictProperties.ContainsKey(nPropertyDataType) Then
                dr("PropertyType") = dictProperties(nPropertyDataType)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads PropertyDataTypeID and writes the lookup's DisplayName into a new PropertyDataType
    ''' column, which matches the aliases used in the non-SQL query. An ID with no match leaves the
    ''' cell null.
    ''' </summary>
    Private Sub AddPropertyDisplayNameToDataTable(ByRef dtProperties As DataTable)
        'Get the property data type for all Properties
        Dim dtPropertiesType As DataTable = mvarHyDrawGenData.GetPropertiesType()
        Dim dictProperties As New Dictionary(Of Integer, String)
        For Each dr As DataRow In dtPropertiesType.Rows
            dictProperties.Add(Convert.ToInt32(dr("PropertyTypeID")), dr("DisplayName").ToString)
        Next
        Dim columnPropertyType As DataColumn = dtPropertiesType.Columns("DisplayName")
        dtProperties.Columns.Add("PropertyDataType", columnPropertyType.DataType)
        For Each dr As DataRow In dtProperties.Rows
            Dim nPropertyDataType As Integer = dr.Field(Of Integer)("PropertyDataTypeID")
            If dictProperties.ContainsKey(nPropertyDataType) Then
                dr("PropertyDataType") = dictProperties(nPropertyDataType)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lets the caller name the output column, but it reads the ID from PropertyDataType, so it
    ''' suits tables where that column still holds the integer type ID.
    ''' </summary>
    Private Sub AddPropertyDisplayNameToDataTable(ByRef dtProperties As DataTable, ColumnName As String)
        'Get the property data type for all Properties
        Dim dtPropertiesType As DataTable = mvarHyDrawGenData.GetPropertiesType()
        Dim dictProperties As New Dictionary(Of Integer, String)
        For Each dr As DataRow In dtPropertiesType.Rows
            dictProperties.Add(Convert.ToInt32(dr("PropertyTypeID")), dr("DisplayName").ToString)
        Next
        Dim columnDisplay As DataColumn = dtPropertiesType.Columns("DisplayName")
        dtProperties.Columns.Add(ColumnName, columnDisplay.DataType)
        For Each dr As DataRow In dtProperties.Rows
            Dim nPropertyDataType As Integer = dr.Field(Of Integer)("PropertyDataType")
            If dictProperties.ContainsKey(nPropertyDataType) Then
                dr(ColumnName) = dictProperties(nPropertyDataType)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills UnitCategory and Unit from the default-unit lookup for the given system, matching on
    ''' UnitCategoryID. For example, a lookup row with UnitCategoryID 3 gives its category name and
    ''' unit to every property row whose UnitCategoryID is 3.
    ''' </summary>
    Private Sub AddUnitCatergoryAndUnitToDataTable(ByRef dtProperties As DataTable, UnitType As EnumUnitType)
        Dim dtUnitCategories As DataTable = mvarHyDrawGenData.GetCategoriesWithDefaultUnits(UnitType)
        Dim dictHyUnits As New Dictionary(Of Integer, String)
        Dim dictHyUnitCategories As New Dictionary(Of Integer, String)
        ' Both dictionaries are built from the same lookup rows, so they hold the same keys. A
        ' repeated UnitCategoryID throws here.
        For Each dr As DataRow In dtUnitCategories.Rows
            dictHyUnitCategories.Add(Convert.ToInt32(dr("UnitCategoryID")), dr("UnitCategory").ToString)
            dictHyUnits.Add(Convert.ToInt32(dr("UnitCategoryID")), dr("Unit").ToString)
        Next
        Dim columnUnitCategory As DataColumn = dtUnitCategories.Columns("UnitCategory")
        dtProperties.Columns.Add(columnUnitCategory.ColumnName, columnUnitCategory.DataType)
        Dim columnUnit As DataColumn = dtUnitCategories.Columns("Unit")
        dtProperties.Columns.Add(columnUnit.ColumnName, columnUnit.DataType)
        For Each dr As DataRow In dtProperties.Rows
            ' Properties without a category are skipped, leaving both added columns null.
            If dr.IsNull("UnitCategoryID") Then Continue For
            Dim nUnitCategoryID As Integer = dr.Field(Of Integer)("UnitCategoryID")
            If dictHyUnitCategories.ContainsKey(nUnitCategoryID) Then
                dr("UnitCategory") = dictHyUnitCategories(nUnitCategoryID)
            End If
            ' Testing dictHyUnitCategories before reading dictHyUnits works because the two
            ' dictionaries share keys.
            If dictHyUnitCategories.ContainsKey(nUnitCategoryID) Then
                dr("Unit") = dictHyUnits(nUnitCategoryID)
            End If
        Next


    End Sub
    ''' <summary>
    ''' Unlike the helper above, this reads the category ID from a column named UnitCategory, so the
    ''' table must still hold integer IDs there. It adds the default Unit and UnitPrecision for each
    ''' category.
    ''' </summary>
    Private Sub AddUnitAndUnitPrecisionToDataTable(ByRef dtProperties As DataTable, UnitType As EnumUnitType)
        'Get the default units for all category IDs for the given unit system
        Dim dtUnitCategories As DataTable = mvarHyDrawGenData.GetCategoriesWithDefaultUnits(UnitType)
        Dim dictHyUnitPrecision As New Dictionary(Of Integer, String)
        Dim dictHyUnits As New Dictionary(Of Integer, String)
        For Each dr As DataRow In dtUnitCategories.Rows
            dictHyUnitPrecision.Add(Convert.ToInt32(dr("UnitCategoryID")), dr("UnitPrecision").ToString)
            dictHyUnits.Add(Convert.ToInt32(dr("UnitCategoryID")), dr("Unit").ToString)
        Next
        Dim columnUnit As DataColumn = dtUnitCategories.Columns("Unit")
        dtProperties.Columns.Add(columnUnit.ColumnName, columnUnit.DataType)
        Dim columnUnitPrecision As DataColumn = dtUnitCategories.Columns("UnitPrecision")
        dtProperties.Columns.Add(columnUnitPrecision.ColumnName, columnUnitPrecision.DataType)
        For Each dr As DataRow In dtProperties.Rows
            ' A null category leaves Unit and UnitPrecision null for that row.
            If dr.IsNull("UnitCategory") Then Continue For
            Dim nUnitCategory As Integer = dr.Field(Of Integer)("UnitCategory")
            If dictHyUnitPrecision.ContainsKey(nUnitCategory) Then  'If we have the UnitCategoryID in the dictionary, then add the default Unit Precision
                dr("UnitPrecision") = dictHyUnitPrecision(nUnitCategory)
            End If
            If dictHyUnits.ContainsKey(nUnitCategory) Then  'If we have the UnitCategoryID in the dictionary, then add the default Unit
                dr("Unit") = dictHyUnits(nUnitCategory)
            End If
        Next

    End Sub

    ''' <summary>
    ''' A reduced form of the helper above that adds only the Unit column, keyed on the integer in
    ''' UnitCategory.
    ''' </summary>
    Private Sub AddUnitToDataTable(ByRef dtProperties As DataTable, UnitType As EnumUnitType)
        Dim dtUnitCategories As DataTable = mvarHyDrawGenData.GetCategoriesWithDefaultUnits(UnitType)
        Dim dictHyUnits As New Dictionary(Of Integer, String)
        For Each dr As DataRow In dtUnitCategories.Rows
            dictHyUnits.Add(Convert.ToInt32(dr("UnitCategoryID")), dr("Unit").ToString)
        Next
        Dim columnUnit As DataColumn = dtUnitCategories.Columns("Unit")
        dtProperties.Columns.Add(columnUnit.ColumnName, columnUnit.DataType)
        For Each dr As DataRow In dtProperties.Rows
            ' Rows with no category keep a null Unit, and so do categories missing from the
            ' lookup.
            If dr.IsNull("UnitCategory") Then Continue For
            Dim nUnitCategoryID As Integer = dr.Field(Of Integer)("UnitCategory")
            If dictHyUnits.ContainsKey(nUnitCategoryID) Then
                dr("Unit") = dictHyUnits(nUnitCategoryID)
            End If
        Next

    End Sub

#End Region

End Class
