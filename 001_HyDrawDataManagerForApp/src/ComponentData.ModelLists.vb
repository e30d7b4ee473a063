Imports System.ComponentModel
Imports HyDrawSystem

Partial Public Class ComponentData : Implements IDisposable
    ''' <summary>
    ''' Gets the component data.
    ''' </summary>
    Public Function GetComponentData(ApplicationID As Integer, compTypeId As Integer, manufacturer As String, modelCode As String, ByVal UnitType As Utilities.EnumUnitType, ModelsWithSymbols As Boolean) As DataTable
        Dim dt = GetModelList(ApplicationID, compTypeId, manufacturer, modelCode, ModelsWithSymbols, False, "", "")
        If Not dt Is Nothing Then
            PopulateOptionalProperties(dt, compTypeId, False)
            ChangeTableValuesToCurntUnit(dt, UnitType)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Gets the sub system data.
    ''' </summary>
    Public Function GetSubSystemData(ByVal ApplicationID As Integer, ByVal compTypeId As Integer, ByVal manufacturer As String, ByVal modelCode As String, ByVal ModelFamily As String, ByVal UnitType As Utilities.EnumUnitType, ByVal IsSubSystem As Boolean, ByVal PartNumber As String) As DataTable
        Dim dt = GetModelList(ApplicationID, compTypeId, manufacturer, modelCode, True, IsSubSystem, ModelFamily, PartNumber)
        If Not dt Is Nothing Then
            PopulateOptionalProperties(dt, compTypeId, False)
            ChangeTableValuesToCurntUnit(dt, UnitType)
        End If
        Return dt
    End Function
    Public Function GetSubSystemDataForHLM(ByVal ApplicationID As Integer, ByVal compTypeId As Integer, ByVal manufacturer As String, ByVal modelCode As String, ByVal ModelFamily As String, ByVal UnitType As Utilities.EnumUnitType, ByVal IsSubSystem As Boolean, ByVal PartNumber As String) As DataTable
        Dim dt = GetModelListWithPartNumber(ApplicationID, compTypeId, manufacturer, modelCode, True, IsSubSystem, ModelFamily, PartNumber)
        If Not dt Is Nothing Then
            PopulateOptionalProperties(dt, compTypeId, False)
            ChangeTableValuesToCurntUnit(dt, UnitType)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Gets the sub system data.
    ''' </summary>
    Public Function GetSubSystemData(ByVal ApplicationID As Integer, ByVal compTypeId As Integer, ByVal manufacturer As String, ByVal modelCode As String, ByVal UnitType As Utilities.EnumUnitType, ByVal IsSubSystem As Boolean) As DataTable
        Dim dt = GetModelList(ApplicationID, compTypeId, manufacturer, modelCode, True, IsSubSystem, "", "")
        If Not dt Is Nothing Then
            PopulateOptionalProperties(dt, compTypeId, False)
            ChangeTableValuesToCurntUnit(dt, UnitType)
        End If
        Return dt
    End Function
    Public Function GetAllModelProperties(ByVal CheckedProperties As List(Of String), ByVal StartIndex As Integer, ByVal EndIndex As Integer, ByVal CompTypeIdstr As String, Optional Manufacture As String = "", Optional ModelCode As String = "", Optional ModelFamily As String = "", Optional ByVal PartNumber As String = "") As DataTable
        Dim QueryString As String = "Select finaltable.ModelCodeID,"
        Dim FromString As String = " From "
        Dim FromString2 As String = ""
        Dim WhereString As String = " on "
        Dim FinalQueryString As String
        Dim dtProperties As DataTable = GetProperties()
        CompTypeIdstr = FormatIdList(CompTypeIdstr)
        Dim WhereClause As String
        For i = StartIndex To EndIndex - 1
            Dim InternalN As String
            If i = StartIndex Then
                For j = StartIndex To EndIndex - 1
                    If CheckedProperties(j).ToString = "ModelCode" Or CheckedProperties(j).ToString = "Description" Or CheckedProperties(j).ToString = "BaseModel" Then
                        Continue For
                    End If
                    FromString = FromString & "("
                Next
            End If
            InternalN = CheckedProperties.Item(i)
            If ("MODELCODE,DESCRIPTION,BASEMODEL".Contains(InternalN.ToUpper)) Then
                If i = StartIndex Then
                    QueryString = QueryString & "finaltable." & InternalN
                    FromString = " From "
                    For j = StartIndex To EndIndex - 1
                        If CheckedProperties(j).ToString = "ModelCode" Or CheckedProperties(j).ToString = "Description" Or CheckedProperties(j).ToString = "BaseModel" Then
                            Continue For
                        End If
                        FromString = FromString & "("
                    Next
                    FromString2 = FromString2 & "(select * from components where components.componenttypeid in (" & CompTypeIdstr & ")) as finaltable "
                    WhereString = ""
                Else
                    QueryString = QueryString & ",finaltable." & InternalN
                End If
            Else
                Dim dr() As DataRow = dtProperties.Select("InternalName='" & InternalN.Replace("'", "''") & "'")
                If dr.Length > 0 Then
                    Dim ID As String = dr(0).ItemArray(8).ToString
                    Dim TableName As String = dr(0).ItemArray(1).ToString
                    If TableName = "PortSize" Then
                        TableName = "Port_Size"
                    End If
                    If dr(0).ItemArray(14).ToString = "-1" Or CBool(dr(0).ItemArray(14).ToString) Then
                        Dim ValueTableName As String = dr(0).ItemArray(11).ToString
                        If i = StartIndex Then
                            QueryString = QueryString & "table" & i.ToString & "." & TableName
                            FromString = FromString & "(select * from components where components.componenttypeid in (" & CompTypeIdstr & ")) as finaltable left join(select " & ValueTableName & "." & ID & " As " & TableName & "," & dr(0).ItemArray(13).ToString & ".ModelCodeId from " & ValueTableName & " left join " & dr(0).ItemArray(13).ToString
                            FromString = FromString & " on " & ValueTableName & "." & ID & "Id = " & dr(0).ItemArray(13).ToString & "." & ID & "Id) As table" & i.ToString
                            FromString2 = FromString2 & " on " & "table" & i.ToString & "." & dr(0).ItemArray(13).ToString & ".ModelCodeID =finaltable.ModelCodeID)"
                            WhereString = ""
                        Else
                            QueryString = QueryString & ",table" & i.ToString & "." & TableName
                            WhereString = WhereString & "left join (select " & ValueTableName & "." & ID & " As " & TableName & "," & dr(0).ItemArray(13).ToString & ".ModelCodeId from " & ValueTableName & " left join " & dr(0).ItemArray(13).ToString
                            WhereString = WhereString & " on " & ValueTableName & "." & ID & "Id = " & dr(0).ItemArray(13).ToString & "." & ID & "Id) As table" & i.ToString
                            WhereString = WhereString & " On table" & i.ToString & ".ModelCodeID = finaltable.ModelCodeID)"
                        End If
                    Else
                        Dim ValueTableName As String = dr(0).ItemArray(13).ToString
                        If i = StartIndex Then
                            QueryString = QueryString & ValueTableName & "." & ID
                            FromString = FromString & "(select * from components where components.componenttypeid in (" & CompTypeIdstr & ")) as finaltable left join " & ValueTableName
                            WhereString = WhereString & ValueTableName & ".ModelCodeID =finaltable.ModelCodeID)"
                        Else
                            QueryString = QueryString & "," & ValueTableName & "." & ID
                            WhereString = WhereString & " left Join " & ValueTableName & " On " & ValueTableName & ".ModelCodeID =finaltable.ModelCodeID)"
                        End If
                    End If
                Else
                    WhereString = WhereString & ")"
                End If
            End If
        Next
        If Manufacture <> "All" Then
            Manufacture = If(Manufacture, String.Empty).Replace("'", "''")
            FromString = FromString.Insert(6, "(")
            WhereString = WhereString & " left join manufacturer on manufacturer.manufacturerid = finaltable.manufacturerId) "
            WhereClause = WhereClause & " Manufacturer.Manufacturer Like '" & Manufacture & "%' And "
        End If
        If ModelCode <> "" Then
            WhereClause = WhereClause & AddSearchByInQueryForXML(ModelCode, "ModelCode", WhereClause, True, False)
        End If
        If ModelFamily <> "" Then
            WhereClause = WhereClause & AddSearchByInQueryForXML(ModelFamily, "BaseModel", WhereClause, True, False)
        End If
        If PartNumber <> "" Then
            PartNumber = PartNumber.Replace("'", "''")
            FromString = FromString.Insert(6, "(")
            WhereString = WhereString & " left join ComponentPartNumber on ComponentPartNumber.ModelCodeId = finaltable.ModelCodeId)"
            WhereClause = WhereClause & "ComponentPartNumber.PartNumber Like '" & PartNumber & "%' And "
        End If
        If WhereClause <> vbNullString Then
            WhereClause = " Where " & WhereClause.Trim.Substring(0, (WhereClause.Length - 5))
        End If
        FinalQueryString = QueryString & FromString & FromString2 & WhereString & WhereClause & " order by finaltable.ModelCode"
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(FinalQueryString, "Components")
        Return dt

    End Function

    Public Function GetAllModelPropertiesNew(ByVal CheckedProperties As List(Of String), ByVal StartIndex As Integer, ByVal EndIndex As Integer, ByVal CompTypeIdstr As String, Optional Manufacture As String = "", Optional ModelCode As String = "", Optional ModelFamily As String = "", Optional ByVal PartNumber As String = "") As DataTable
        Dim QueryString As String = "Select finaltable.ModelCodeID,"
        Dim FromString As String = " From "
        Dim FromString2 As String = ""
        Dim WhereString As String = " on "
        Dim FinalQueryString As String
        Dim dtProperties As DataTable = GetProperties()
        CompTypeIdstr = FormatIdList(CompTypeIdstr)

        Dim WhereClause As String
        For i = StartIndex To EndIndex - 1
            Dim InternalN As String
            If i = StartIndex Then
                For j = StartIndex To EndIndex - 1
                    If CheckedProperties(j).ToString = "ModelCode" Or CheckedProperties(j).ToString = "Description" Or CheckedProperties(j).ToString = "BaseModel" Then
                        Continue For
                    End If
                    FromString = FromString & "("
                Next
            End If
            InternalN = CheckedProperties.Item(i)
            If ("modelcode,description,basemodel".Contains(InternalN.ToLowerInvariant)) Then
                If i = StartIndex Then
                    QueryString = QueryString & "finaltable." & InternalN
                    FromString = " From "
                    For j = StartIndex To EndIndex - 1
                        If CheckedProperties(j).ToString = "ModelCode" Or CheckedProperties(j).ToString = "Description" Or CheckedProperties(j).ToString = "BaseModel" Then
                            Continue For
                        End If
                        FromString = FromString & "("
                    Next
                    FromString2 = FromString2 & "(select * from components where components.componenttypeid in (" & CompTypeIdstr & ")) as finaltable "
                    WhereString = ""
                Else
                    QueryString = QueryString & ",finaltable." & InternalN
                End If
            Else

                Dim dr() As DataRow = dtProperties.Select("InternalName='" & InternalN.Replace("'", "''") & "'")
                If dr.Length > 0 Then
                    Dim ID As String = dr(0).ItemArray(8).ToString
                    Dim TableName As String = dr(0).ItemArray(1).ToString
                    If TableName = "PortSize" Then
                        TableName = "Port_Size"
                    End If
                    If dr(0).ItemArray(14).ToString = "-1" Or CBool(dr(0).ItemArray(14).ToString) Then
                        Dim ValueTableName As String = dr(0).ItemArray(11).ToString


                        If i = StartIndex Then
                            QueryString = QueryString & "table" & i.ToString & "." & TableName
                            FromString = FromString & "(select * from components where components.componenttypeid in (" & CompTypeIdstr & ")) as finaltable left join(select " & ValueTableName & "." & ID & " As " & TableName & "," & dr(0).ItemArray(13).ToString & ".ModelCodeId from " & ValueTableName & " left join " & dr(0).ItemArray(13).ToString
                            FromString = FromString & " on " & ValueTableName & "." & ID & "Id = " & dr(0).ItemArray(13).ToString & "." & ID & "Id) As table" & i.ToString
                            FromString2 = FromString2 & " on " & "table" & i.ToString & "." & dr(0).ItemArray(13).ToString & ".ModelCodeID =finaltable.ModelCodeID)"
                            WhereString = ""
                        Else
                            QueryString = QueryString & ",table" & i.ToString & "." & TableName
                            WhereString = WhereString & "left join (select " & ValueTableName & "." & ID & " As " & TableName & "," & dr(0).ItemArray(13).ToString & ".ModelCodeId from " & ValueTableName & " left join " & dr(0).ItemArray(13).ToString
                            WhereString = WhereString & " on " & ValueTableName & "." & ID & "Id = " & dr(0).ItemArray(13).ToString & "." & ID & "Id) As table" & i.ToString
                            WhereString = WhereString & " On table" & i.ToString & ".ModelCodeID = finaltable.ModelCodeID)"
                        End If
                    Else
                        Dim ValueTableName As String = dr(0).ItemArray(13).ToString
                        If i = StartIndex Then
                            QueryString = QueryString & ValueTableName & "." & ID
                            FromString = FromString & "(select * from components where components.componenttypeid in (" & CompTypeIdstr & ")) as finaltable left join " & ValueTableName
                            WhereString = WhereString & ValueTableName & ".ModelCodeID =finaltable.ModelCodeID)"
                        Else
                            QueryString = QueryString & "," & ValueTableName & "." & ID
                            WhereString = WhereString & " left Join " & ValueTableName & " On " & ValueTableName & ".ModelCodeID =finaltable.ModelCodeID)"
                        End If

                    End If
                Else
                    WhereString = WhereString & ")"
                End If
            End If
        Next
        If Manufacture <> "All" Then
            Manufacture = If(Manufacture, String.Empty).Replace("'", "''")
            FromString = FromString.Insert(6, "(")
            WhereString = WhereString & " left join manufacturer on manufacturer.manufacturerid = finaltable.manufacturerId) "
            WhereClause = WhereClause & " Manufacturer.Manufacturer Like '" & Manufacture & "%' And "
        End If
        If ModelCode <> "" Then
            WhereClause = WhereClause & AddSearchByInQueryForXMLNew(ModelCode, "ModelCode", WhereClause, True, False)
        End If
        If ModelFamily <> "" Then
            WhereClause = WhereClause & AddSearchByInQueryForXMLNew(ModelFamily, "BaseModel", WhereClause, True, False)
        End If
        If PartNumber <> "" Then
            PartNumber = PartNumber.Replace("'", "''")
            FromString = FromString.Insert(6, "(")
            WhereString = WhereString & " left join ComponentPartNumber on ComponentPartNumber.ModelCodeId = finaltable.ModelCodeId)"
            WhereClause = WhereClause & "ComponentPartNumber.PartNumber Like '" & PartNumber & "%' And "
        End If
        If WhereClause <> vbNullString Then
            WhereClause = " Where " & WhereClause.Trim.Substring(0, (WhereClause.Length - 5))
        End If
        FinalQueryString = QueryString & FromString & FromString2 & WhereString & WhereClause & " order by finaltable.ModelCode"
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(FinalQueryString, "Components")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            WhereClause = ""
            If Manufacture <> "All" Then

                WhereClause = WhereClause & " Manufacturer.Manufacturer Like '" & Manufacture & "%' And "
            End If
            If ModelCode <> "" Then
                WhereClause = WhereClause & AddSearchByInQueryForXMLNew(ModelCode, "ModelCode", WhereClause, False, False)
            End If
            If ModelFamily <> "" Then
                WhereClause = WhereClause & AddSearchByInQueryForXMLNew(ModelFamily, "BaseModel", WhereClause, False, False)
            End If
            If PartNumber <> "" Then
                WhereClause = WhereClause & "ComponentPartNumber.PartNumber Like '" & PartNumber & "%' And "
            End If
            If WhereClause <> vbNullString Then
                WhereClause = " Where " & WhereClause.Trim.Substring(0, (WhereClause.Length - 5))
            End If

            FinalQueryString = QueryString & FromString & FromString2 & WhereString & WhereClause & " order by finaltable.ModelCode"
            dt = FillUsingAdapterAndReturnDataTable(FinalQueryString, "Components")
            Return dt
        Else
            Return dt
        End If
    End Function

    Private Shared Function FormatIdList(ByVal ids As String) As String
        Return String.Join(",", If(ids, String.Empty).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).
                           Select(Function(s) Integer.Parse(s.Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' To the get model list.
    ''' </summary>
    Public Function GetModelList(ApplicationID As Integer, compTypeId As Integer, manufacturer As String, modelCode As String, ByVal ModelsWithSymbols As Boolean, ByVal IsSubSystem As Boolean, Optional ByVal ModelFamily As String = "", Optional ByVal PartNumber As String = "") As DataTable
        Dim selectString As String = "Select Components.ModelCodeID,ModelCode,BaseModel, Description, Manufacturer"
        If PartNumber <> String.Empty Then
            selectString = selectString & " ,ComponentPartNumber.PartNumber"
        End If
        selectString = selectString & " FROM Components,Manufacturer "
        If PartNumber <> String.Empty Then
            selectString = selectString & " ,ComponentPartNumber "
        End If
        selectString = selectString & "   WHERE  Components.ApplicationID= " & ApplicationID
        If compTypeId <> 0 Then
            selectString = selectString & " And ComponentTypeID = " & compTypeId
        Else
            selectString = selectString & " And ComponentTypeID In(Select ComponentTypeID From ComponentTypes where HasSymbol =" & MiscFunctions.GetBooleanValue(ModelsWithSymbols) & " And IsSubSystems =" & MiscFunctions.GetBooleanValue(IsSubSystem) & ")"
        End If
        selectString = selectString & " And Components.ManufacturerID=Manufacturer.ManufacturerID"
        If PartNumber <> String.Empty Then
            selectString = selectString & " And Components.ModelCodeID=ComponentPartNumber.ModelCodeID"
        End If
        If manufacturer <> String.Empty Then
            manufacturer = manufacturer.Replace("'", "''")
            selectString = selectString & " And manufacturer.Manufacturer='" & manufacturer & "'"
        End If
        If modelCode <> String.Empty Then
            modelCode = modelCode.Replace("'", "''")
            selectString = selectString & " and ModelCode Like '" & modelCode & "%'"
        End If
        If ModelFamily <> String.Empty Then
            ModelFamily = ModelFamily.Replace("'", "''")
            selectString = selectString & " and BaseModel Like '" & ModelFamily & "%'"
        End If
        If PartNumber <> String.Empty Then
            PartNumber = PartNumber.Replace("'", "''")
            selectString = selectString & " and PartNumber Like '" & PartNumber & "%'"
        End If

        Return FillUsingAdapterAndReturnDataTable(selectString, "ComponentData")

    End Function
    Public Function GetModelListWithPartNumber(ApplicationID As Integer, compTypeId As Integer, manufacturer As String, modelCode As String, ByVal ModelsWithSymbols As Boolean, ByVal IsSubSystem As Boolean, Optional ByVal ModelFamily As String = "", Optional ByVal PartNumber As String = "") As DataTable

        Dim selectString As String = "Select Components.ModelCodeID,ModelCode,BaseModel, Description, Manufacturer,ComponentPartNumber.PartNumber"
        selectString = selectString & " from ((Components INNER JOIN Manufacturer ON Components.ManufacturerID=Manufacturer.ManufacturerID )"
        selectString = selectString & " LEFT JOIN ComponentPartNumber ON Components.ModelCodeID= ComponentPartNumber.ModelCodeID )"
        selectString = selectString & "   WHERE  Components.ApplicationID= " & ApplicationID
        If compTypeId <> 0 Then
            selectString = selectString & " And ComponentTypeID = " & compTypeId
        Else
            selectString = selectString & " And ComponentTypeID In(Select ComponentTypeID From ComponentTypes where HasSymbol =" & MiscFunctions.GetBooleanValue(ModelsWithSymbols) & " And IsSubSystems =" & MiscFunctions.GetBooleanValue(IsSubSystem) & ")"
        End If
        If manufacturer <> String.Empty Then
            manufacturer = manufacturer.Replace("'", "''")
            selectString = selectString & " And manufacturer.Manufacturer='" & manufacturer & "'"
        End If
        Dim selectStringold As String = selectString
        If modelCode <> String.Empty Then
            selectString = AddSearchByInQuery(modelCode, "ModelCode", selectString, True, False)
        End If
        If ModelFamily <> String.Empty Then
            selectString = AddSearchByInQuery(ModelFamily, "BaseModel", selectString, True, False)
        End If
        If PartNumber <> String.Empty Then
            PartNumber = ProcessModelCode(PartNumber, True)
            selectString = selectString & " and PartNumber Like '" & PartNumber & "%'"
        End If
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(selectString, "ComponentData")

        If Not String.IsNullOrWhiteSpace(modelCode) AndAlso modelCode.Any(Function(ch) Not Char.IsLetterOrDigit(ch)) OrElse Not String.IsNullOrWhiteSpace(ModelFamily) AndAlso ModelFamily.Any(Function(ch) Not Char.IsLetterOrDigit(ch)) OrElse dt Is Nothing OrElse dt.Rows.Count = 0 Then
            selectString = selectStringold
            If modelCode <> String.Empty Then
                selectString = AddSearchByInQuery(modelCode, "ModelCode", selectStringold, False, False)
            End If
            If ModelFamily <> String.Empty Then
                selectString = AddSearchByInQuery(ModelFamily, "BaseModel", selectString, False, False)
            End If
            If PartNumber <> String.Empty Then
                selectString = selectString & " and PartNumber Like '" & PartNumber & "%'"
            End If
            dt = FillUsingAdapterAndReturnDataTable(selectString, "ComponentData")
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Gets the acessory list.
    ''' </summary>
    Public Function GetAcessoryList(ApplicationID As Integer, compTypeId As Integer, modelCode As String, manufacturer As String, SearchCriteria As String(), ByVal UnitType As Utilities.EnumUnitType, ByVal SearchCondition() As String) As DataTable

        Dim strWhere As String = String.Empty

        Dim selectString As String = "SELECT ModelCodeID, ModelCode,BaseModel, Manufacturer, Description,ComponentTypeId"
        selectString = selectString & " FROM Components, manufacturer"
        selectString = selectString & " WHERE Manufacturer.ManufacturerID = Components.ManufacturerID "
        If manufacturer <> String.Empty Then
            manufacturer = manufacturer.Replace("'", "''")
            If MiscFunctions.UseSQLLibrary Then
                selectString = selectString & " and manufacturer.Manufacturer=N'" & manufacturer & "'"
            Else
                selectString = selectString & " and manufacturer.Manufacturer='" & manufacturer & "'"
            End If
        End If
        If compTypeId <> 0 Then
            strWhere = strWhere & " and ComponentTypeId = " & compTypeId
        Else
            strWhere = strWhere & " and ComponentTypeId IN (" & compTypeId
            Dim dt As DataTable = GetComponentTypeAcce(ApplicationID)
            For i = 0 To dt.Rows.Count - 1
                If i = 0 Then
                    strWhere = strWhere & dt.Rows(i).Item(0)
                Else
                    strWhere = strWhere & "," & dt.Rows(i).Item(0)
                End If
            Next
            strWhere = strWhere & ")"
        End If
        If modelCode <> String.Empty Then
            modelCode = modelCode.Replace("'", "''")
            If MiscFunctions.UseSQLLibrary Then
                strWhere = strWhere & " and ModelCode Like N'" & modelCode & "%'"
            Else
                strWhere = strWhere & " and ModelCode Like '" & modelCode & "%'"
            End If
        End If
        If strWhere <> String.Empty Then
            selectString = selectString & strWhere
        End If
        selectString = selectString & " order by Manufacturer"
        Dim dt1 As DataTable = FillUsingAdapterAndReturnDataTable(selectString, "ComponentData")


        If dt1 Is Nothing Then
            Return Nothing
        Else
            If SearchCriteria IsNot Nothing Then
                If dt1.Rows.Count > 0 Then
                    AddSearchProperties(dt1, SearchCriteria, UnitType, SearchCondition, False, "")
                End If
            End If
            Return dt1
        End If


    End Function

    Function GetAllModelCodes(ApplicationID As Integer)
        Dim selectString As String

        If MiscFunctions.UseSQLLibrary Then
            selectString = "Select ModelCode from Components Where ApplicationID = " & ApplicationID
        Else
            selectString = "Select ModelCode from Components Where ApplicationID =" & ApplicationID
        End If
        Return FillUsingAdapterAndReturnDataTable(selectString, "ModelCodes")

    End Function
    ''' <summary>
    ''' To the get model codes.
    ''' </summary>
    Public Function GetModelCodes(ByVal ModelsWithSymbols As Boolean) As DataTable
        Dim selectString As String = "Select  ModelCode  FROM Components "
        selectString = selectString & " WHERE ComponentTypeID IN(Select ComponentTypeID From ComponentTypes where HasSymbol =" & MiscFunctions.GetBooleanValue(ModelsWithSymbols) & ")"
        Return FillUsingAdapterAndReturnDataTable(selectString, "ModelCodes")
    End Function

    ''' <summary>
    ''' Gets the model data.
    ''' </summary>
    Public Function GetModelData(compTypeId As Integer, modelCode As String, ByVal UnitType As Utilities.EnumUnitType) As DataTable
        If modelCode.Trim() = String.Empty Then
            Return Nothing
        End If
        modelCode = modelCode.Replace("'", "''")
        Dim selectString As String = "Select ModelCodeID, ModelCode ,BaseModel, Description, Manufacturer " &
                                 "FROM Components,Manufacturer " &
                                 "WHERE "
        selectString = selectString & " Components.ManufacturerID=Manufacturer.ManufacturerID"
        If MiscFunctions.UseSQLLibrary Then
            selectString = selectString & " and ModelCode = N'" & modelCode & "'"
        Else
            selectString = selectString & " and ModelCode = '" & modelCode & "'"
        End If

        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(selectString, "ComponentData")
        PopulateOptionalProperties(dt, compTypeId, False)
        ChangeTableValuesToCurntUnit(dt, UnitType)

        Return dt

    End Function

    Public Function GetModelDataForApp(compTypeId As Integer, modelCode As String, ByVal UnitType As Utilities.EnumUnitType, Optional ByVal IsAccessory As Boolean = False) As DataTable
        modelCode = modelCode.Replace("'", "''")
        If modelCode.Trim() = String.Empty Then
            Return Nothing
        End If
        Dim selectString As String = "Select ModelCodeID, ModelCode ,BaseModel, Description, Manufacturer " &
                                 "FROM Components,Manufacturer " &
                                 "WHERE "
        selectString = selectString & " Components.ManufacturerID=Manufacturer.ManufacturerID"
        If MiscFunctions.UseSQLLibrary Then
            selectString = selectString & " and ModelCode = N'" & modelCode & "'"
        Else
            selectString = selectString & " and ModelCode = '" & modelCode & "'"
        End If

        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(selectString, "ComponentData")

        PopulateOptionalProperties(dt, compTypeId, IsAccessory)

        Return dt

    End Function


#Region "Component type related functions"
    ''' <summary>
    ''' Gets the type of the component.
    ''' </summary>
    Public Overridable Function GetComponentType(ByVal applicationID As Integer, ByVal IsSubsytem As Boolean, Optional ByVal Name As String = "") As DataTable
        Dim selectString As String = "Select ComponentTypeID,ComponentType,HasSymbol From ComponentTypes Where ApplicationID = " & applicationID & " and IsSubSystems=" & MiscFunctions.GetBooleanValue(IsSubsytem)

        If Name.Trim <> String.Empty Then
            Name = Name.Replace("'", "''")
            selectString = selectString & " and ComponentType = '" & Name & "'"
        End If
        selectString = selectString & " order by ComponentType"
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(selectString, "ComponentType")
        Return dt
    End Function
    Public Overridable Function GetComponentType(ByVal applicationID As Integer, Optional ByVal Name As String = "") As DataTable
        Dim selectString As String = "Select ComponentTypeID,ComponentType,HasSymbol From ComponentTypes Where ApplicationID = " & applicationID

        If Name.Trim <> String.Empty Then
            Name = Name.Replace("'", "''")
            selectString = selectString & " and ComponentType = '" & Name & "'"
        End If
        selectString = selectString & " order by ComponentType"
        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(selectString, "ComponentType")
        Return dt
    End Function

    Public Function GetComponentTypeFromComponentGroup(ByVal ComponentGroupInternalName As String) As DataTable
        Dim selectString As String = "Select CT.ComponentType,CT.ComponentTypeID From ComponentTypes CT,ComponentTypeGroup CTG Where CT.ComponentTypeGroupID = CTG.ID "

        selectString = selectString & " and CTG.GroupInternalName = '" & If(ComponentGroupInternalName, String.Empty).Replace("'", "''") & "'"

        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(selectString, "ComponentType")
        Return dt
    End Function

    Public Function GetCompTypeFromCompGroupAndAppID(ComponentGroupInternalName As String, ApplicationID As Integer) As DataTable
        Dim selectString As String = "Select CT.ComponentType,CT.ComponentTypeID From ComponentTypes CT,ComponentTypeGroup CTG Where CT.ComponentTypeGroupID = CTG.ID "
        selectString = selectString & " and CTG.GroupInternalName = '" & If(ComponentGroupInternalName, String.Empty).Replace("'", "''") & "' and CT.ApplicationID =  " & ApplicationID

        Dim dt As DataTable = FillUsingAdapterAndReturnDataTable(selectString, "ComponentType")
        Return dt
    End Function


#End Region 'Component type related functions
End Class
