' Builds property lists for components and model codes from database tables, and saves component
' data back. Each reader method resolves an application ID, component type ID or model code ID,
' fetches a DataTable of property definitions, and copies its InternalName, DisplayProperty,
' IsVisible, SortKey, PropertyDataType, UnitCategory and DisplayName columns into PropertySpec
' objects. When a model code is given, values are filled from model data. Most readers come in
' pairs doing the same work: one returns a Properties collection and the other a PropertySpec
' array grown one slot per row. The write methods wrap an incoming PropertySpec array in a
' collection, insert or update the component row, and then write the remaining property values
' keyed by model code ID.
Imports HyDrawSystem
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Xml

Imports HyDrawUtility


Partial Public Class ComponentData
    Implements IDisposable

#Region "Methods"

#Region "Fill Properties"

    ''' <summary>
    ''' Fills the properties for the component without model code selected
    ''' </summary>
    ''' <param name="componentType">Type of the component like Actuator,Control Valve etc</param>
    ''' <param name="applicationType">Type of the application like Valve Sizing etc</param>
    ''' <returns>Filled properties array</returns>
    Public Function GetComponentDesignPropertiesInsertSymbolWCF(ByVal componentType As String, ByVal applicationType As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.PropertySpec()
        ' Prop stays Nothing until the first row is copied, so a type with no design properties
        ' returns Nothing rather than an empty array.
        Dim Prop() As PropertySpec = Nothing
        Dim appID As Integer = mvarHyDrawGenData.GetApplicationID(applicationType)
        Dim spec As PropertySpec
        ' The component type ID is resolved from the name within the application, and design
        ' properties are fetched by that ID. The collection version below passes the name and
        ' application ID instead.
        Dim CompTypeID As Integer = GetCompTypeIDFromCompType(componentType, appID)
        spec = New PropertySpec
        Dim CompDetalsTables As DataTable = GetComponentDesignProperties(CompTypeID)
        Dim i As Short = 0
        For j As Integer = 0 To CompDetalsTables.Rows.Count - 1
            spec = New PropertySpec
            ' Each column is assigned from Object by implicit conversion with no DBNull check, so
            ' these columns must hold non-null values of a convertible type.
            spec.InternalName = CompDetalsTables.Rows(j)("InternalName")
            spec.Displayable = CompDetalsTables.Rows(j)("DisplayProperty")
            spec.Visible = CompDetalsTables.Rows(j)("IsVisible")
            spec.SortKey = CompDetalsTables.Rows(j)("SortKey")
            spec.Datatype = CInt(CompDetalsTables.Rows(j)("PropertyDataType"))
            spec.UnitCategory = CompDetalsTables.Rows(j)("UnitCategory")
            spec.Name = CompDetalsTables.Rows(j)("DisplayName")

            ' ReDim Preserve grows the array by one slot per row and keeps earlier entries. On the
            ' third row i is 2, giving a length of 3. Because i is a Short, the index cannot pass
            ' 32767.
            ReDim Preserve Prop(i)
            Prop(i) = spec
            i += 1S
            spec = Nothing
        Next

        Return Prop
    End Function

    ''' <summary>
    ''' Maps the same columns as GetComponentDesignPropertiesInsertSymbolWCF, but adds each spec to
    ''' a Properties collection in row order. Definitions are looked up by component type name plus
    ''' application ID. With no rows the result is an empty collection, not Nothing.
    ''' </summary>
    Public Function GetComponentDesignPropertiesInsertSymbol(ByVal componentType As String, ByVal applicationType As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties
        Dim props As New Properties
        Dim appID As Integer = mvarHyDrawGenData.GetApplicationID(applicationType)
        Dim spec As New PropertySpec
        Dim CompDetalsTables As DataTable = GetComponentDesignProperties(componentType, appID)

        For j As Integer = 0 To CompDetalsTables.Rows.Count - 1
            spec = New PropertySpec
            spec.InternalName = CompDetalsTables.Rows(j)("InternalName")
            spec.Displayable = CompDetalsTables.Rows(j)("DisplayProperty")
            spec.Visible = CompDetalsTables.Rows(j)("IsVisible")
            spec.SortKey = CompDetalsTables.Rows(j)("SortKey")
            spec.Datatype = CInt(CompDetalsTables.Rows(j)("PropertyDataType"))
            spec.UnitCategory = CompDetalsTables.Rows(j)("UnitCategory")
            spec.Name = CompDetalsTables.Rows(j)("DisplayName")

            props.AddProperty(spec)
            spec = Nothing
        Next

        Return props
    End Function

    ''' <summary>
    ''' Return Model Data
    ''' </summary>
    Public Function GetModelProperties(ByVal CompleteModelcode As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties
        Dim props As New Properties
        Dim spec As PropertySpec
        Dim componentTypeID As Integer

        ' A blank or all-space model code returns an empty collection before any database call.
        ' Calling Trim on Nothing raises a NullReferenceException, so callers must pass a string.
        If CompleteModelcode.Trim = String.Empty Then Return props

        ' The Select filter doubles single quotes, so a code such as O'Ring becomes 'O''Ring'
        ' inside the filter expression and matches exactly.
        Dim CModelDatatbl As DataTable = GetModelDataForAppNew(CompleteModelcode, unitType, False)

        Dim Drw() As DataRow = CModelDatatbl.Select("ModelCode = '" & Replace(CompleteModelcode, "'", "''") & "'")
        ' Having no matching row and having a ComponentTypeID of 0 both end the method with an
        ' empty collection.
        If Drw.Length = 0 Then Return props
        componentTypeID = CInt(Drw(0)("ComponentTypeID"))

        If componentTypeID = 0 Then Return props

        ' Definitions are fetched with the requested unit system, so their Unit column can be
        ' shown in the display name below.
        Dim CompDetalsTables As DataTable = GetComponentModelPropertiesNew(componentTypeID, unitType)

        For j As Integer = 0 To CompDetalsTables.Rows.Count - 1

            spec = New PropertySpec
            spec.InternalName = CompDetalsTables.Rows(j)("InternalName")
            spec.Displayable = CompDetalsTables.Rows(j)("DisplayProperty")
            spec.Visible = CompDetalsTables.Rows(j)("IsVisible")
            spec.SortKey = CompDetalsTables.Rows(j)("SortKey")
            spec.Datatype = CInt(CompDetalsTables.Rows(j)("PropertyDataType"))
            spec.UnitCategory = CompDetalsTables.Rows(j)("UnitCategory")

            ' For datatype Number the stored unit, when present, is added to the display name in
            ' braces; DisplayName "Size" with Unit "mm" gives "Size {mm}". A DBNull unit leaves
            ' the name unchanged.
            If spec.Datatype = PropertySpec.EnumDataType.Number Then
                If IsDBNull(CompDetalsTables.Rows(j)("Unit")) Then
                    spec.Name = CompDetalsTables.Rows(j)("DisplayName")
                Else
                    spec.Name = CompDetalsTables.Rows(j)("DisplayName") & " {" & CompDetalsTables.Rows(j)("Unit") & "}"
                End If
            Else
                spec.Name = CompDetalsTables.Rows(j)("DisplayName")
            End If

            ' The uppercase comparison matches the model code property whatever its case. Its
            ' value is the caller's string, not a table value.
            If spec.InternalName.ToUpper = "MODELCODE" Then
                spec.Value = CompleteModelcode
            Else
                ' Values are read from the first row of the model table by column name. A property
                ' with no column of the same name gets "", and a DBNull becomes String.Empty.
                If CModelDatatbl.Columns.Contains(spec.InternalName) Then
                    Dim specvalue As String = If(IsDBNull(CModelDatatbl.Rows(0)(spec.InternalName)), String.Empty, CStr(CModelDatatbl.Rows(0)(spec.InternalName)))
                    ' The stored value is converted to the requested unit system only when
                    ' datatype is Number, propertyType is "Number" and UnitCategory is nonzero.
                    ' Category 0 keeps the value as stored.
                    If spec.Datatype = PropertySpec.EnumDataType.Number And CompDetalsTables.Rows(j)("propertyType") = "Number" Then

                        If spec.UnitCategory <> 0 Then
                            specvalue = ConvertValueFromDBUnitToCurrentUnit(mvarHyDrawGenData, spec.InternalName, specvalue, unitType)
                        End If
                    End If
                    spec.Value = specvalue
                Else
                    spec.Value = ""
                End If
            End If
            ' InitalValue is set to the loaded value. The insert-symbol and design-property
            ' methods never set it.
            spec.InitalValue = spec.Value
            props.AddProperty(spec)
            spec = Nothing
        Next

        Return props
    End Function

    ''' <summary>
    ''' Resolves the model code to its ID, then to a component type ID, and reads values from
    ''' GetModelDataForApp. Unlike GetModelProperties, this method adds no unit suffix and does no
    ''' unit conversion, so values come back as the data table holds them.
    ''' </summary>
    Public Function GetModelPropertiesForApplication(ByVal CompleteModelcode As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties

        Dim props As New Properties
        Dim spec As PropertySpec
        Dim CompTypeID As Integer
        Dim ModelCodeID As Integer
        Dim CustPropsTable As DataTable
        Dim ComponentCustPropTbl As DataTable
        If CompleteModelcode.Trim = String.Empty Then Return props
        ModelCodeID = getModelCodeIDbyModelCode(CompleteModelcode)
        CompTypeID = GetCompTypeIdByModelCodeID(ModelCodeID)
        ' A component type ID of 0 returns the empty collection without reading model data.
        If CompTypeID = 0 Then Return props
        CustPropsTable = GetModelDataForApp(CompTypeID, CompleteModelcode, unitType, False)
        ComponentCustPropTbl = GetComponentModelProperties(CompTypeID)
        For j As Integer = 0 To ComponentCustPropTbl.Rows.Count - 1
            spec = New PropertySpec
            spec.InternalName = ComponentCustPropTbl.Rows(j)("InternalName")
            spec.Displayable = ComponentCustPropTbl.Rows(j)("DisplayProperty")
            spec.Visible = ComponentCustPropTbl.Rows(j)("IsVisible")
            spec.SortKey = ComponentCustPropTbl.Rows(j)("SortKey")
            spec.Datatype = CInt(ComponentCustPropTbl.Rows(j)("PropertyDataType"))
            spec.UnitCategory = CInt(ComponentCustPropTbl.Rows(j)("UnitCategory"))
            spec.Name = ComponentCustPropTbl.Rows(j)("DisplayName")
            If spec.InternalName.ToUpper = "MODELCODE" Then
                spec.Value = CompleteModelcode
            Else
                If CustPropsTable.Columns.Contains(spec.InternalName) Then
                    ' Each value comes from the first row of the model data, with DBNull turned
                    ' into String.Empty. Properties without a matching column get "".
                    spec.Value = If(IsDBNull(CustPropsTable.Rows(0)(spec.InternalName)), String.Empty, CStr(CustPropsTable.Rows(0)(spec.InternalName)))
                Else
                    spec.Value = ""
                End If
            End If
            spec.InitalValue = spec.Value
            props.AddProperty(spec)
            spec = Nothing
        Next

        Return props
    End Function
    ''' <summary>
    ''' Works like GetModelPropertiesForApplication, but takes the component type ID from the
    ''' matching ModelCode row of GetModelDataForAppNew instead of two separate ID lookups.
    ''' </summary>
    Public Function GetModelPropertiesForApplicationNew(ByVal CompleteModelcode As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties

        Dim props As New Properties
        Dim spec As PropertySpec
        Dim CompTypeID As Integer
        Dim ComponentCustPropTbl As DataTable
        If CompleteModelcode.Trim = String.Empty Then Return props

        Dim CustPropsTable As DataTable = GetModelDataForAppNew(CompleteModelcode, unitType, False)

        ' A Nothing or empty model table returns an empty collection before the row lookup.
        If CustPropsTable Is Nothing OrElse CustPropsTable.Rows.Count = 0 Then Return props

        Dim Drw() As DataRow = CustPropsTable.Select("ModelCode = '" & Replace(CompleteModelcode, "'", "''") & "'")
        ' The component type comes from the first row whose ModelCode equals the argument exactly,
        ' with single quotes doubled in the filter.
        CompTypeID = CInt(Drw(0)("ComponentTypeID"))
        If CompTypeID = 0 Then Return props
        ComponentCustPropTbl = GetComponentModelPropertiesNew(CompTypeID, unitType)

        For j As Integer = 0 To ComponentCustPropTbl.Rows.Count - 1
            spec = New PropertySpec
            spec.InternalName = ComponentCustPropTbl.Rows(j)("InternalName")
            spec.Displayable = ComponentCustPropTbl.Rows(j)("DisplayProperty")
            spec.Visible = ComponentCustPropTbl.Rows(j)("IsVisible")
            spec.SortKey = ComponentCustPropTbl.Rows(j)("SortKey")
            spec.Datatype = CInt(ComponentCustPropTbl.Rows(j)("PropertyDataType"))
            spec.UnitCategory = CInt(ComponentCustPropTbl.Rows(j)("UnitCategory"))
            spec.Name = ComponentCustPropTbl.Rows(j)("DisplayName")
            If spec.InternalName.ToUpper = "MODELCODE" Then
                spec.Value = CompleteModelcode
            Else
                If CustPropsTable.Columns.Contains(spec.InternalName) Then
                    spec.Value = If(IsDBNull(CustPropsTable.Rows(0)(spec.InternalName)), String.Empty, CStr(CustPropsTable.Rows(0)(spec.InternalName)))
                Else
                    spec.Value = ""
                End If
            End If
            spec.InitalValue = spec.Value
            props.AddProperty(spec)
            spec = Nothing
        Next

        Return props
    End Function

    ''' <summary>
    ''' This function returns properties after updating the values of the properties
    ''' </summary>
    ''' <param name="componentType">Type of the component like Actuator,Control Valve etc</param>
    ''' <param name="applicationType">Type of the application like Valve Sizing etc</param>
    ''' <param name="modelcode">String specifying modelcode for which properties to be retrieved.</param>
    ''' <returns>Filled properties collection</returns>
    ''' <remarks>Returns properties for application. Includes function,common and custom properties</remarks>
    Public Function GetPropertiesInsertSymbol(ByVal componentType As String, ByVal applicationType As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType, Optional ByVal modelcode As String = "") As HyDrawSystem.Properties
        Dim props As New Properties
        Dim appID As Integer
        Dim spec As PropertySpec
        Dim ModelCodeID As Integer

        'Xml separation
        If componentType = "Port" Then
            Dim objExternalPortData = New ExternalPortData(DataFolderPath, Nothing)
            props = objExternalPortData.GetPortPropertiesInsertSymbol(unitType)
            objExternalPortData.Dispose()
            objExternalPortData = Nothing
            Return props
        End If

        appID = mvarHyDrawGenData.GetApplicationID(applicationType)

        ' An empty modelcode leaves ModelCodeID at 0, which gives every property the value
        ' String.Empty. Otherwise the code is resolved by getModelCodeIDbyModelCodeOrBase.
        If modelcode <> "" Then
            ModelCodeID = getModelCodeIDbyModelCodeOrBase(modelcode)
        Else
            ModelCodeID = 0
        End If

        spec = New PropertySpec
        ' Definitions are looked up by component type name and application ID, the same key the
        ' design-property collection method uses.
        Dim ComponentCustPropTbl As DataTable = GetComponentModelProperties(componentType, appID)
        For j As Integer = 0 To ComponentCustPropTbl.Rows.Count - 1
            spec = New PropertySpec
            spec.InternalName = ComponentCustPropTbl.Rows(j)("InternalName")
            spec.Displayable = ComponentCustPropTbl.Rows(j)("DisplayProperty")
            spec.Visible = ComponentCustPropTbl.Rows(j)("IsVisible")
            spec.SortKey = ComponentCustPropTbl.Rows(j)("SortKey")
            spec.Datatype = CInt(ComponentCustPropTbl.Rows(j)("PropertyDataType"))
            spec.UnitCategory = CInt(ComponentCustPropTbl.Rows(j)("UnitCategory"))
            spec.Name = ComponentCustPropTbl.Rows(j)("DisplayName")

            If ModelCodeID <> 0 Then
                ' Contains is a case-sensitive substring test, so any internal name holding
                ' "ModelCode" (for example "ModelCodeSuffix") receives the passed model code.
                ' GetModelProperties uses an exact uppercase match instead.
                If spec.InternalName.Contains("ModelCode") Then
                    spec.Value = modelcode
                Else
                    Dim val As String
                    ' Every other property costs one GetCustPropDataByModelCodeID call. Ten
                    ' definitions with a resolved model code mean nine value lookups.
                    val = GetCustPropDataByModelCodeID(ModelCodeID, spec.InternalName)
                    spec.Value = val
                End If
            Else
                spec.Value = String.Empty
            End If

            props.AddProperty(spec)
            spec = Nothing


        Next
        Return props
    End Function


#End Region

    ''' <summary>
    ''' Array counterpart of the design-property readers, but UnitCategory is not copied onto the
    ''' spec. For Number rows it is only read to look up the default unit for the requested unit
    ''' system. The result is Nothing when there are no rows.
    ''' </summary>
    Public Function GetComponentDesignPropertiesWCF(ByVal componentType As String, ByVal applicationType As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.PropertySpec()
        Dim Prop() As PropertySpec = Nothing
        Dim appID As Integer = mvarHyDrawGenData.GetApplicationID(applicationType)
        Dim spec As PropertySpec
        Dim CompTypeID As Integer = GetCompTypeIDFromCompType(componentType, appID)
        spec = New PropertySpec
        Dim CompDetalsTables As DataTable = GetComponentDesignProperties(CompTypeID)
        Dim i As Short = 0
        For j As Integer = 0 To CompDetalsTables.Rows.Count - 1
            spec = New PropertySpec
            spec.InternalName = CompDetalsTables.Rows(j)("InternalName")
            spec.Displayable = CompDetalsTables.Rows(j)("DisplayProperty")
            spec.Visible = CompDetalsTables.Rows(j)("IsVisible")
            spec.SortKey = CompDetalsTables.Rows(j)("SortKey")
            spec.Datatype = CInt(CompDetalsTables.Rows(j)("PropertyDataType"))

            If spec.Datatype = PropertySpec.EnumDataType.Number Then
                ' A DBNull in UnitCategory fails the conversion to Integer here, so Number rows
                ' need a category value.
                Dim unitCategory As Integer = CompDetalsTables.Rows(j)("UnitCategory")
                Dim DefaultUnit As String = mvarHyDrawGenData.GetDefaultUnit(unitCategory, unitType)

                If DefaultUnit.Trim = String.Empty Then
                    spec.Name = CompDetalsTables.Rows(j)("DisplayName")
                Else
                    spec.Name = CompDetalsTables.Rows(j)("DisplayName")
                End If
            Else
                spec.Name = CompDetalsTables.Rows(j)("DisplayName")

            End If
            ' The array grows one slot per row, as in GetComponentDesignPropertiesInsertSymbolWCF,
            ' with the same Short index limit.
            ReDim Preserve Prop(i)
            Prop(i) = spec
            i += 1S
            spec = Nothing
        Next

        Return Prop
    End Function

#Region "Fill Properties"
    ''' <summary>
    ''' Array version of the model-property readers. Definitions come from GetCompCustProperty, and
    ''' each value comes from a separate GetCustPropDataByModelCodeID call. The result is Nothing
    ''' for a blank code, an unresolved type, or a type without definitions.
    ''' </summary>
    Public Function GetModelPropertiesWCF(ByVal CompleteModelcode As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.PropertySpec()
        Dim prop() As PropertySpec = Nothing
        Dim CompTypeID As Integer
        Dim ModelCodeID As Integer

        If CompleteModelcode.Trim = String.Empty Then Return prop
        ModelCodeID = getModelCodeIDbyModelCode(CompleteModelcode)
        CompTypeID = GetCompTypeIdByModelCodeID(ModelCodeID)
        ' A component type ID of 0 returns Nothing, not an empty array, so callers must check for
        ' Nothing.
        If CompTypeID = 0 Then Return prop
        Dim spec As PropertySpec

        Dim i As Short = 0
        Dim CustPropsTable As DataTable = GetCompCustProperty(CompTypeID)

        For j As Integer = 0 To CustPropsTable.Rows.Count - 1

            spec = New PropertySpec
            spec.InternalName = CustPropsTable.Rows(j)("InternalName")
            spec.Displayable = CustPropsTable.Rows(j)("DisplayProperty")
            spec.Visible = CustPropsTable.Rows(j)("IsVisible")
            spec.SortKey = CustPropsTable.Rows(j)("SortKey")
            spec.Datatype = CInt(CustPropsTable.Rows(j)("PropertyDataType"))

            spec.UnitCategory = CInt(CustPropsTable.Rows(j)("UnitCategory"))
            spec.Name = CustPropsTable.Rows(j)("DisplayName")

            If spec.InternalName.ToUpper = "MODELCODE" Then
                spec.Value = CompleteModelcode
            Else
                ' One lookup per property row, keyed by model code ID and internal name. Unlike
                ' the collection readers, this is not a column read from a single model row.
                Dim str As String = GetCustPropDataByModelCodeID(ModelCodeID, spec.InternalName)
                spec.Value = str
            End If
            spec.InitalValue = spec.Value
            ReDim Preserve prop(i)
            prop(i) = spec
            i += 1S
            spec = Nothing

        Next

        Return prop
    End Function

#End Region

    ''' <summary>
    ''' This function returns properties after updating the values of the properties
    ''' </summary>
    ''' <param name="componentType">Type of the component like Actuator,Control Valve etc</param>
    ''' <param name="applicationType">Type of the application like Valve Sizing etc</param>
    ''' <param name="modelcode">String specifying modelcode for which properties to be retrieved.</param>
    ''' <returns>Filled properties array</returns>
    ''' <remarks>Returns properties for application. Includes function,common and custom properties</remarks>
    Public Function GetPropertiesInsertSymbolWCF(ByVal componentType As String, ByVal applicationType As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType, Optional ByVal modelcode As String = "") As HyDrawSystem.PropertySpec()
        ' The application ID is looked up before the Port check, even though the Port path does
        ' not use it.
        Dim appID As Integer = mvarHyDrawGenData.GetApplicationID(applicationType)
        Dim spec As PropertySpec
        Dim CompTypeID As Integer
        Dim ModelCodeID As Integer
        Dim Prop() As PropertySpec = Nothing
        Dim i As Short = 0
        ' Port properties come from ExternalPortData as an array, and the helper is disposed
        ' before the early return.
        If componentType = "Port" Then
            Dim objExternalPortData = New ExternalPortData("", Nothing)
            Prop = objExternalPortData.GetPortPropertiesWCF(unitType)
            objExternalPortData.Dispose()
            objExternalPortData = Nothing
            Return Prop
        End If
        CompTypeID = GetCompTypeIDFromCompType(componentType, appID)

        If modelcode <> "" Then
            ModelCodeID = getModelCodeIDbyModelCodeOrBase(modelcode)
        Else
            ModelCodeID = 0
        End If
        spec = New PropertySpec
        ' Definitions are fetched by component type ID here, while GetPropertiesInsertSymbol
        ' fetches them by type name and application ID.
        Dim ComponentCustPropTbl As DataTable = GetComponentModelProperties(CompTypeID)
        For j As Integer = 0 To ComponentCustPropTbl.Rows.Count - 1
            spec = New PropertySpec
            spec.InternalName = ComponentCustPropTbl.Rows(j)("InternalName")
            spec.Displayable = ComponentCustPropTbl.Rows(j)("DisplayProperty")
            spec.Visible = ComponentCustPropTbl.Rows(j)("IsVisible")
            spec.SortKey = ComponentCustPropTbl.Rows(j)("SortKey")
            spec.Datatype = CInt(ComponentCustPropTbl.Rows(j)("PropertyDataType"))
            spec.UnitCategory = CInt(ComponentCustPropTbl.Rows(j)("UnitCategory"))
            spec.Name = ComponentCustPropTbl.Rows(j)("DisplayName")


            If ModelCodeID <> 0 Then
                ' This uses the same case-sensitive substring rule as GetPropertiesInsertSymbol,
                ' so both methods give the model code to the same properties.
                If spec.InternalName.Contains("ModelCode") Then
                    spec.Value = modelcode
                Else
                    Dim val As String
                    val = GetCustPropDataByModelCodeID(ModelCodeID, spec.InternalName)
                    spec.Value = val
                End If
            Else
                spec.Value = String.Empty
            End If

            ReDim Preserve Prop(i)
            Prop(i) = spec
            i += 1S
            spec = Nothing


        Next

        Return Prop

    End Function

    Public Function InsertCompDataWCF(ByVal PropsArray() As PropertySpec, ByVal compTypeID As Integer, ByVal ApplicationID As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Boolean
        ' The array is wrapped in Properties so entries can be read by internal name. Only the
        ' BaseModel lookup is inside Try, so a missing BaseModel leaves String.Empty.
        Dim props As New Properties
        ' The Int16 counter limits the input to 32767 entries.
        For i As Int16 = 0 To PropsArray.Length - 1
            props.AddProperty(PropsArray(i))
        Next

        Dim modelcode As String
        modelcode = props.Item("ModelCode").Value
        Dim manuf As String
        manuf = props.Item("Manufacturer").Value
        Dim desc As String
        desc = props.Item("Description").Value

        Dim basemodel As String
        basemodel = String.Empty
        Try
            basemodel = props.Item("BaseModel").Value
        Catch ex As Exception

        End Try

        Dim manufID As Integer
        ' The manufacturer name is turned into an ID before the insert, because the Components row
        ' stores ManufacturerID rather than the name.
        manufID = GetMasterPropertyID("Manufacturer", "Manufacturer", manuf, "", 0, 0)
        Dim sql As String
        ' Text values have single quotes doubled, so a model code A'1 is written as 'A''1'. The
        ' numeric IDs are concatenated as they are.
        sql = "Insert into Components (ModelCode,ManufacturerID,Description,ComponentTypeID,BaseModel,ApplicationID) Values('" & Replace(modelcode, "'", "''") & "' ," & manufID & ",'" & Replace(desc, "'", "''") & "'," & compTypeID & ",'" & Replace(basemodel, "'", "''") & "'," & ApplicationID & ")"
        Dim results As Boolean
        Dim errMessage As String = ""
        Dim rowsAffected As Integer = 0
        Dim ActualRowsAffected As Integer = 0
        'and now insert the custom property data to catalog table
        If TransactedCommandExicuteNonQuery(sql, errMessage, rowsAffected, ActualRowsAffected) Then
            Dim ModelCodeID As Integer
            ' The new row's ID is read back by model code, so the insert must be findable by that
            ' code before any property is written.
            ModelCodeID = getModelCodeIDbyModelCode(modelcode)
            Dim Propname As String = String.Empty
            For i As Integer = 0 To props.PropertyCount - 1
                Propname = props.Item(i).InternalName.ToUpper.ToString
                ' The four fields already stored in the Components row are skipped, compared in
                ' uppercase. Every other property is written, even an empty one. With ModelCode,
                ' Manufacturer and Size present, only Size is passed to UpdatePropertyValue.
                If Propname <> "MODELCODE" And Propname <> "MANUFACTURER" And Propname <> "DESCRIPTION" And Propname <> "BASEMODEL" Then
                    UpdatePropertyValue(props.Item(i).InternalName, ModelCodeID, props.Item(i).Value)
                End If
            Next

            ' results is set once the insert succeeds. The per-property updates above do not
            ' change it.
            results = True
        End If
        Return results
    End Function

    Public Function SaveAccessory_WCF(ByVal AccesryPropArray() As PropertySpec, ByVal ComponentType As String, ByVal Application As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Boolean
        ' Incoming specs are loaded into the accessory's ModelData in array order.
        Dim aCessoryobj As New Accessory
        For i As Int16 = 0 To AccesryPropArray.Length - 1
            aCessoryobj.ModelData.AddProperty(AccesryPropArray(i))
        Next
        aCessoryobj.ComponentType = ComponentType
        Dim AppID As Integer
        AppID = mvarHyDrawGenData.GetApplicationID(Application)
        Dim ModelCodeID As Integer
        ' Typing the collection as Object makes the PropertyCount, Item and Value calls below
        ' late-bound.
        Dim PropsCollaction As Object = aCessoryobj.ModelData
        Dim errmessage As String = String.Empty


        ' With one property or none, validation and the model code lookup are skipped. ModelCodeID
        ' stays 0, so the data goes to InsertCompData.
        If PropsCollaction.PropertyCount > 1 Then
            Try
                ' Or evaluates all four lookups. An empty Manufacturer, Description, ModelCode or
                ' BaseModel, or any exception from a lookup, returns False without saving.
                If PropsCollaction.Item("Manufacturer").Value = String.Empty Or
                    PropsCollaction.Item("Description").Value = String.Empty Or
                    PropsCollaction.Item("ModelCode").Value = String.Empty Or
                    PropsCollaction.Item("BaseModel").Value = String.Empty Then

                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try

            ' A model code that already has an ID selects the update path below. An ID of 0
            ' selects the insert.
            ModelCodeID = getModelCodeIDbyModelCode(PropsCollaction.Item("ModelCode").Value)

        End If

        Dim CompTypeID As Integer
        CompTypeID = GetCompTypeIDFromCompType(aCessoryobj.ComponentType, AppID)

        If ModelCodeID <> 0 Then
            ' A failed update returns False. The error text filled into errmessage is not passed
            ' back to the caller.
            If UpdateComponentData(PropsCollaction, ModelCodeID, errmessage, UnitType, False) = False Then
                Return False
            End If
        Else
            ' The result of InsertCompData is not checked, so the method returns True after any
            ' insert attempt.
            InsertCompData(PropsCollaction, CompTypeID, AppID, UnitType, False)
        End If
        Return True

    End Function
#End Region
End Class
