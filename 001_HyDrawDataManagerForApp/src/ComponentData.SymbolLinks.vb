' Builds SQL text for the component library database and returns the results as DataTables that
' tie components (keyed by model code ID) to their linked symbols, documents, manufacturers and
' properties. Every query runs through FillUsingAdapterAndReturnDataTable on the class's oConn
' connection. An OleDb error there yields an empty table instead of an exception, so callers check
' row counts rather than catching errors. Most string inputs have single quotes doubled before
' they go inside quoted literals, and when UseSQLLibrary is set many literals get the N prefix
' that SQL Server uses for Unicode text. The component search overloads forward to the array-based
' versions, which fetch base rows, then add optional properties and datasheets, while the unit
' helpers use mvarHyDrawGenData to derive conversion factors and rounding precision for numeric
' properties.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Linq
Imports HyDrawSystem.Utilities

Partial Public Class ComponentData
	Implements IDisposable
	''' <summary>
	''' The array overload also returns ComponentDocuments.ModelCodeId, so a caller that passes
	''' several IDs can tell which component each document row belongs to. An empty array, or a
	''' single ID of 0, adds no ModelCodeId filter, so the query returns documents linked to any
	''' component.
	''' </summary>
	Public Function GetLinkDocs(ByVal modelCodeID As Integer()) As DataTable
		Dim SqlStr As String
		SqlStr = "Select Document.DocumentID,FileName,Description,FolderName, FolderPath, isWebFolder,ComponentDocuments.ModelCodeId"
		SqlStr = SqlStr & " From Document, DocumentDescription, ComponentDocuments, DocumentSubFolders, DocumentMainFolders "
		SqlStr = SqlStr & " Where DocumentDescription.DescriptionID = Document.DescriptionID And Document.DocumentID = ComponentDocuments.DocumentID "
		SqlStr = SqlStr & " and Document.SubFolderID = DocumentSubFolders.SubFolderID and DocumentSubFolders.FolderId = DocumentMainFolders.FolderID"
        ' A single element becomes an equality test, so {5} appends "ModelCodeId=5". A lone 0 is
        ' treated as "no filter" rather than as an ID.
        If modelCodeID.Length = 1 Then
            If modelCodeID(0) <> 0 Then
                SqlStr = SqlStr & " and ComponentDocuments.ModelCodeId=" & modelCodeID(0)
            End If
        ElseIf modelCodeID.Length > 1 Then
            ' Several IDs become one IN list built from the first element plus a comma for each
            ' later one, so {3,7,9} produces "IN (3,7,9)".
            SqlStr = SqlStr & " and ComponentDocuments.ModelCodeId IN (" & modelCodeID(0)
            For i As Integer = 1 To modelCodeID.Length - 1
                SqlStr = SqlStr & "," & modelCodeID(i)
            Next
            SqlStr = SqlStr & ")"
        End If

		' The five-table join from the lines above keeps only documents that have a description, a
		' subfolder and a main folder. A document missing any of these rows does not appear.
		Return FillUsingAdapterAndReturnDataTable(SqlStr, "LinkedDocuments")

	End Function
    ''' <summary>
    ''' Unlike the array overload, this version always filters by the given ID, including 0. It does
    ''' not return the ModelCodeId column.
    ''' </summary>
    Public Function GetLinkDocs(ByVal modelCodeID As Integer) As DataTable
        Dim sqlStr As String
        sqlStr = "Select Document.DocumentID,FileName,Description,FolderName, FolderPath, isWebFolder"
        sqlStr = sqlStr & " From Document, DocumentDescription, ComponentDocuments, DocumentSubFolders, DocumentMainFolders "
        sqlStr = sqlStr & " Where DocumentDescription.DescriptionID = Document.DescriptionID And Document.DocumentID = ComponentDocuments.DocumentID "
        sqlStr = sqlStr & " and Document.SubFolderID = DocumentSubFolders.SubFolderID and DocumentSubFolders.FolderId = DocumentMainFolders.FolderID"
        sqlStr = sqlStr & " and ComponentDocuments.ModelCodeId = " & modelCodeID
        Return FillUsingAdapterAndReturnDataTable(sqlStr, "LinkedDocuments")
    End Function
    ''' <summary>
    ''' Returns every symbol name linked to the component across all libraries. The result has one
    ''' row per link, so a component linked in several libraries can repeat a name.
    ''' </summary>
    Public Function GetSymbolName(ByVal modelCodeID As Integer) As DataTable
        Dim sqlStr As String
        sqlStr = "Select SymbolName From SymbolComponentLink Where ModelCodeID = " & modelCodeID
        Return FillUsingAdapterAndReturnDataTable(sqlStr, "SymbolName")

    End Function
    ''' <summary>
    ''' Quoting of the symbol name is left to AddQuotes. The result is limited to one library, so
    ''' the same symbol name in another library is not matched.
    ''' </summary>
    Public Function GetModelCodeLinkwithSymbolName(ByVal symbolName As String, ByVal LibraryID As Integer) As DataTable
        Dim sqlStr As String

        sqlStr = "select SymbolName,ModelCodeID from SymbolComponentLink where SymbolName = " & AddQuotes(symbolName)
        sqlStr = sqlStr & "And LibraryID = " & LibraryID

        Return FillUsingAdapterAndReturnDataTable(sqlStr, "SymbolComponentTable")
    End Function
	Public Function GetComponentCategories() As DataTable

		Dim sqlstring As String


		sqlstring = "Select CategoryName From ComponentCategories"

		Return FillUsingAdapterAndReturnDataTable(sqlstring, "CategoryName")

	End Function

    ''' <summary>
    ''' This lookup has no library filter. A symbol name shared by several libraries returns the
    ''' model codes linked in all of them.
    ''' </summary>
    Public Function GetLinkedModelCode(ByVal symbolName As String) As DataTable
        ' Get List Of ModelCodes Linked With Symbol
        Dim sqlStr As String = "SELECT ModelCode From Components,SymbolComponentLink Where Components.ModelCodeId = SymbolComponentLink.ModelCodeID and  SymbolComponentLink.SymbolName = " & AddQuotes(symbolName)
        Return FillUsingAdapterAndReturnDataTable(sqlStr, "LinkedModelCodes")


    End Function
    ''' <summary>
    ''' The inner join to Manufacturer drops any linked component whose ManufacturerID has no
    ''' matching Manufacturer row.
    ''' </summary>
    Public Function GetModelDataLinkedToSymbol(ByVal symbolName As String, ByVal LibraryID As Integer) As DataTable
        Dim sqlstring As String
        sqlstring = " SELECT SymbolComponentLink.ModelCodeID,Components.ModelCode,Components.Description, Manufacturer.Manufacturer "
        sqlstring = sqlstring & " FROM SymbolComponentLink, Components, Manufacturer"
        sqlstring = sqlstring & " WHERE Components.ModelCodeID = SymbolComponentLink.ModelCodeID  and SymbolComponentLink.SymbolName = " & AddQuotes(symbolName)
        sqlstring = sqlstring & "and SymbolComponentLink.LibraryID = " & LibraryID
        sqlstring = sqlstring & " and Manufacturer.ManufacturerID=Components.ManufacturerID"
        Return FillUsingAdapterAndReturnDataTable(sqlstring, "LinkedModelData")
    End Function
    ''' <summary>
    ''' Runs the same query as GetModelDataLinkedToSymbol with BaseModel added. It then reports
    ''' through the ByRef MultipleModelFamily argument, so callers get the rows and the flag from
    ''' one database round trip.
    ''' </summary>
    Public Function GetModelDataLinkedToSymbolMultModelFamily( _
                                    ByVal symbolName As String, _
                                    ByVal LibraryID As Integer, _
                                    ByRef MultipleModelFamily As Boolean) As DataTable
        Dim sqlstring As String
        sqlstring = " SELECT SymbolComponentLink.ModelCodeID,Components.ModelCode,Components.BaseModel,Components.Description, Manufacturer.Manufacturer "
        sqlstring = sqlstring & " FROM SymbolComponentLink, Components, Manufacturer"
        sqlstring = sqlstring & " WHERE Components.ModelCodeID = SymbolComponentLink.ModelCodeID  and SymbolComponentLink.SymbolName = " & AddQuotes(symbolName)
        sqlstring = sqlstring & "and SymbolComponentLink.LibraryID = " & LibraryID
        sqlstring = sqlstring & " and Manufacturer.ManufacturerID=Components.ManufacturerID"
        Dim dtTemp As DataTable = FillUsingAdapterAndReturnDataTable(sqlstring, "LinkedModelData")
        ' The helper's result goes through CBool before it is stored in the caller's variable, and
        ' the same table instance is then returned.
        MultipleModelFamily = CBool(NewIsMultipleModelFamilyExists(dtTemp))
        Return dtTemp
    End Function
    ''' <summary>
    ''' Finds distinct symbol names in one library whose linked components are made by the named
    ''' manufacturer, using two nested IN subqueries instead of a join. Duplicate links therefore
    ''' collapse to one name.
    ''' </summary>
    Public Function GetSymbolsLinkedToManufacturer(ByVal Manfacturer As String, ByVal LibraryID As Integer) As DataTable
        Dim sqlstring As String

        sqlstring = "Select Distinct SymbolName From symbolComponentLink "
        sqlstring = sqlstring & " Where  symbolComponentLink.LibraryID = " & LibraryID & " and ModelCodeId IN(Select ModelCodeID From Components "
        ' Both branches double single quotes in the manufacturer name so a name such as O'Neil
        ' stays inside the literal. They differ only in the N prefix used for the SQL Server
        ' library.
        If UseSQLLibrary Then
            sqlstring = sqlstring & " Where Components.ManufacturerID  IN (Select ManufacturerID from Manufacturer Where Manufacturer = N'" & Replace(Manfacturer, "'", "''") & "'))"
        Else
            sqlstring = sqlstring & " Where Components.ManufacturerID  IN (Select ManufacturerID from Manufacturer Where Manufacturer = " & "'" & Replace(Manfacturer, "'", "''") & "'))"
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlstring, "SymbolNames")


    End Function
    ''' <summary>
    ''' Searches one library for symbols whose components start with the given model-code and/or
    ''' description text. The component type is applied only when both texts are present.
    ''' </summary>
    Public Function GetSymbolsLinkedToModelCode(ByVal PartOfModelCode As String, ByVal PartOfDescription As String, ByVal ComponentTypeID As Integer, ByVal LibraryID As Integer) As DataTable

        ' Quotes are doubled before the emptiness tests below. A value made of only quotes
        ' therefore still counts as non-empty.
        PartOfModelCode = PartOfModelCode.Replace("'", "''")
        PartOfDescription = PartOfDescription.Replace("'", "''")
        Dim sqlstring As String = "Select Distinct SymbolName From symbolComponentLink "
        sqlstring = sqlstring & " Where  symbolComponentLink.LibraryID = " & LibraryID & " and ModelCodeId IN(Select ModelCodeID From Components "


        ' Branches are tried in order. Model text "AB" with description "Valve" and type 3 gives
        ' all three conditions, while "AB" with an empty description falls through to the
        ' model-code-only branch.
        If PartOfModelCode.Trim <> String.Empty And PartOfDescription.Trim <> String.Empty And ComponentTypeID > 0 Then
            sqlstring = sqlstring & " Where Components.ModelCode Like " & "'" & PartOfModelCode & "%'" & " and Components.Description Like " & "'" & PartOfDescription & "%'" & " and Components.ComponentTypeID = " & ComponentTypeID & ")"
        ElseIf PartOfModelCode.Trim <> String.Empty And PartOfDescription.Trim <> String.Empty Then
            sqlstring = sqlstring & " Where Components.ModelCode Like " & "'" & PartOfModelCode & "%'" & " and Components.Description Like " & "'" & PartOfDescription & "%')"
        ElseIf PartOfDescription.Trim <> String.Empty Then
            sqlstring = sqlstring & " Where Components.Description Like " & "'" & PartOfDescription & "%')"
        Else
            ' When both texts are blank, this branch produces Like '%', which matches every
            ' component with a non-null ModelCode. Such a search returns all linked symbols in the
            ' library.
            sqlstring = sqlstring & " Where Components.ModelCode Like " & "'" & PartOfModelCode & "%')"
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlstring, "SymbolNames")

    End Function

    ''' <summary>
    ''' Same prefix search as the library-specific overload, but with no LibraryID condition. Each
    ''' distinct symbol name is returned once even if it exists in several libraries.
    ''' </summary>
    Public Function GetSymbolsLinkedToModelCode(ByVal PartOfModelCode As String, ByVal PartOfDescription As String, ByVal ComponentTypeID As Integer) As DataTable

        'Display Symbols Available In All Libraries
        PartOfModelCode = PartOfModelCode.Replace("'", "''")
        PartOfDescription = PartOfDescription.Replace("'", "''")
        Dim sqlstring As String = "Select Distinct SymbolName From symbolComponentLink "
        sqlstring = sqlstring & " Where ModelCodeId IN(Select ModelCodeID From Components "


        If PartOfModelCode.Trim <> String.Empty And PartOfDescription.Trim <> String.Empty And ComponentTypeID > 0 Then
            sqlstring = sqlstring & " Where Components.ModelCode Like " & "'" & PartOfModelCode & "%'" & " and Components.Description Like " & "'" & PartOfDescription & "%'" & " and Components.ComponentTypeID = " & ComponentTypeID & ")"
        ElseIf PartOfModelCode.Trim <> String.Empty And PartOfDescription.Trim <> String.Empty Then
            sqlstring = sqlstring & " Where Components.ModelCode Like " & "'" & PartOfModelCode & "%'" & " and Components.Description Like " & "'" & PartOfDescription & "%')"
        ElseIf PartOfDescription.Trim <> String.Empty Then
            sqlstring = sqlstring & " Where Components.Description Like " & "'" & PartOfDescription & "%')"
        Else
            sqlstring = sqlstring & " Where Components.ModelCode Like " & "'" & PartOfModelCode & "%')"
        End If


        Return FillUsingAdapterAndReturnDataTable(sqlstring, "SymbolNames")

    End Function
    ''' <summary>
    ''' Returns distinct (SymbolName, LibraryID) pairs, so the same symbol name appears once for
    ''' each library in which a component of that base model is linked.
    ''' </summary>
    Public Function GetSymbolNamesFromBaseModel(ByVal baseModel As String) As DataTable
        'Display Symbols Available In All Libraries
        Dim sqlstring As String = "Select Distinct SymbolName, LibraryID From symbolComponentLink "

        sqlstring = sqlstring & " Where ModelCodeId IN(Select ModelCodeID From Components "
        If UseSQLLibrary Then
            sqlstring = sqlstring & " Where Components.BaseModel = N'" & Replace(baseModel, "'", "''") & "')"
        Else
            sqlstring = sqlstring & " Where Components.BaseModel = '" & Replace(baseModel, "'", "''") & "')"
        End If
        Return FillUsingAdapterAndReturnDataTable(sqlstring, "SymbolName")

    End Function
    ''' <summary>
    ''' Exact match on the full model code. The quotes are doubled once at the top, so both branches
    ''' below reuse the already adjusted value.
    ''' </summary>
    Public Function GetSymbolNamesFromModelCode(ByVal ModelCode As String) As DataTable
        'Display Symbols Available In All Libraries
        ModelCode = ModelCode.Replace("'", "''")
        Dim sqlstring As String = "Select Distinct SymbolName, LibraryID From symbolComponentLink "

        sqlstring = sqlstring & " Where ModelCodeId IN(Select ModelCodeID From Components "
        If UseSQLLibrary Then
            sqlstring = sqlstring & " Where Components.ModelCode = N'" & ModelCode & "')"
        Else
            sqlstring = sqlstring & " Where Components.ModelCode = '" & ModelCode & "')"
        End If

        Return FillUsingAdapterAndReturnDataTable(sqlstring, "SymbolName")

    End Function
    ''' <summary>
    ''' Joins symbols, components, manufacturers and component types to return distinct (SymbolName,
    ''' LibraryID) pairs for one manufacturer, a set of component type IDs and a base model.
    ''' </summary>
    Public Function GetSymbolsLinkedToBaseModelManufacturerNCompTypeID(ByVal Manfacturer As String, ByVal CompTypeID As Integer(), ByVal baseModel As String) As DataTable
        'Get Symbols Linked to base model and manufacturer and Selected ComponentTypeID 
        Dim CompType As String = String.Empty
        ' Builds a comma-separated ID list for the IN clause. With Option Strict Off, each integer
        ' is implicitly turned into text, so {2,4} becomes "2,4".
        For i As Integer = 0 To CompTypeID.Length - 1
            If CompType = "" Then
                CompType = CompTypeID(i)
            Else
                CompType = CompType & "," & CompTypeID(i)
            End If

        Next

        ' Short table aliases are used here, and the base-model condition below refers to the
        ' outer alias C.
        Dim sqlstring As String = "Select Distinct SC.SymbolName, SC.LibraryID From symbolComponentLink SC,Components C,Manufacturer M,ComponentTypes CT"
        sqlstring = sqlstring & " Where SC.ModelCodeId=C.ModelCodeID and C.ManufacturerID=M.ManufacturerID and C.ComponentTypeID=CT.ComponentTypeID"
        sqlstring = sqlstring & " and M.Manufacturer ='" & Replace(Manfacturer, "'", "''") & "' and CT.ComponentTypeID IN(" & CompType & ") and SC.ModelCodeId IN(Select ModelCodeID From Components Where C.BaseModel = '" & Replace(baseModel, "'", "''") & "')"

        Return FillUsingAdapterAndReturnDataTable(sqlstring, "SymbolNames")

    End Function
    ''' <summary>
    ''' Uses a contains match: "45" is wrapped as '%45%' and matches any model code with 45 anywhere
    ''' in it, in contrast to the exact match in GetSymbolNamesFromModelCode.
    ''' </summary>
    Public Function GetSymbolNamesFromPartialModelCode(ByVal ModelCode As String) As DataTable
        'Display Symbols Available In All Libraries
        Dim sqlstring As String = "Select Distinct SymbolName, LibraryID From symbolComponentLink "

        sqlstring = sqlstring & " Where ModelCodeId IN(Select ModelCodeID From Components "
        If UseSQLLibrary Then
            sqlstring = sqlstring & " Where Components.ModelCode like N'%" & Replace(ModelCode, "'", "''") & "%')"
        Else
            sqlstring = sqlstring & " Where Components.ModelCode like '%" & Replace(ModelCode, "'", "''") & "%')"
        End If

        Return FillUsingAdapterAndReturnDataTable(sqlstring, "SymbolName")

    End Function
    ''' <summary>
    ''' Returns the fixed columns of a single component together with its manufacturer name. An
    ''' unknown ID gives an empty table.
    ''' </summary>
    Public Function GetPermanentProperty(ByVal modelCodeID As Integer) As DataTable
        ' Get Permanent Property of Selected Component 
        Dim sqlstr As String = "Select ModelCode,BaseModel,Description,Manufacturer from Components,Manufacturer"
        sqlstr = sqlstr & " Where (Manufacturer.ManufacturerID = Components.ManufacturerID And Components.ModelCodeID =" & modelCodeID & ")"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "Properties")
    End Function
    ''' <summary>
    ''' Resolves the component type name to its ID within the given application. It then lists every
    ''' component of that type, including ModelCodeID so rows can be used for later lookups.
    ''' </summary>
    Public Function GetPermanentProperty(ByVal CompType As String, ByVal ApplicationID As Integer) As DataTable
        ' Get Permanent Property of Selected Component 
        Dim CompTypeID As Integer = GetCompTypeIDFromCompType(CompType, ApplicationID)

        Dim sqlstr As String = "Select ModelCode,BaseModel,Description,Manufacturer,ModelCodeID from Components,Manufacturer"
        sqlstr = sqlstr & " Where ( Manufacturer.ManufacturerID = Components.ManufacturerID And Components.ComponentTypeID =" & CompTypeID & ")"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "Properties")
    End Function
    Public Function GetAllPropInternalName() As DataTable
        ' Used for Search Operation

        Dim sqlstr As String = "Select InternalName from Properties"
        Return FillUsingAdapterAndReturnDataTable(sqlstr, "Properties")

    End Function
    ''' <summary>
    ''' compTypeId arrives as text and is converted with CInt, so a non-numeric value raises a
    ''' conversion error before any query runs.
    ''' </summary>
    Public Function GetLinkedCompDataForApplicatoion(ByVal compTypeId As String, ByVal manufacturer As String, ByVal modelCode As String, ByVal symbolName As String, ByVal libraryID As Integer, ByVal SearchCriteria As String(), ByVal SearchCondition As String(), ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        ' Retieve Components Data (Model Code, Description,Manufacturer and Optional Properties)
        ' Used for Search Operation
        Dim dtTemp As DataTable
        dtTemp = GetLinkedCompDataForApplicatoion(CInt(compTypeId), manufacturer, modelCode, symbolName, libraryID, UnitType)
        ' Filtering runs only when rows exist. An empty result is returned as is, without calling
        ' FilterSearchResults.
        If dtTemp.Rows.Count > 0 Then
            FilterSearchResults(dtTemp, SearchCriteria, SearchCondition, "")
        End If

        Return dtTemp


    End Function

    ''' <summary>
    ''' Wraps the single manufacturer in a one-element array. An empty manufacturer then reaches the
    ''' array overload's blank check and adds no manufacturer filter.
    ''' </summary>
    Public Function GetLinkedCompDataForApplicatoion(ByVal compTypeId As Integer, ByVal manufacturer As String, ByVal modelCode As String, ByVal symbolName As String, ByVal libraryID As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        ' Retieve Components Data (Model Code, Description,Manufacturer and Optional Properties)
        ' Used for Search Operation
        Dim manufacturers(0) As String
        manufacturers(0) = manufacturer

        Return GetLinkedCompDataForApplication(compTypeId, manufacturers, modelCode, symbolName, libraryID, UnitType)

    End Function
    ''' <summary>
    ''' Builds the base component query for one component type, then narrows it by manufacturers,
    ''' model-code prefix and linked symbol. It makes a single attempt and has no fallback, unlike
    ''' GetLinkedCompData.
    ''' </summary>
    Public Function GetLinkedCompDataForApplication(ByVal compTypeId As Integer, ByVal manufacturers As String(), ByVal modelCode As String, ByVal symbolName As String, ByVal libraryID As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        ' Retieve Components Data (Model Code, Description,Manufacturer and Optional Properties)
        ' Used for Search Operation

        Dim sqlstr As String
        Dim dt As DataTable

        ' Get Basic Component Information


        sqlstr = "Select ModelCodeID, ModelCode , Description, Manufacturer, BaseModel FROM Components,Manufacturer WHERE ComponentTypeID= " & compTypeId
        sqlstr = sqlstr & " and Components.ManufacturerID=Manufacturer.ManufacturerID"
        ' One manufacturer becomes an equality test and is skipped when blank. Several
        ' manufacturers become an IN list in which each name has its quotes doubled, and blank
        ' entries in a longer array are kept as empty literals.
        If manufacturers.Length = 1 Then
            If manufacturers(0).Trim <> String.Empty Then
                If UseSQLLibrary Then
                    sqlstr = sqlstr & " and manufacturer.Manufacturer=N'" & manufacturers(0).Replace("'", "''") & "'"
                Else
                    sqlstr = sqlstr & " and manufacturer.Manufacturer='" & manufacturers(0).Replace("'", "''") & "'"
                End If
            End If
        ElseIf manufacturers.Length > 1 Then
            If UseSQLLibrary Then
                sqlstr = sqlstr & " and manufacturer.Manufacturer IN (N'" & manufacturers(0).Replace("'", "''") & "'"
            Else
                sqlstr = sqlstr & " and manufacturer.Manufacturer IN ('" & manufacturers(0).Replace("'", "''") & "'"
            End If
            For i As Integer = 1 To manufacturers.Length - 1
                If UseSQLLibrary Then
                    sqlstr = sqlstr & ",N'" + manufacturers(i).Replace("'", "''") & "'"
                Else
                    sqlstr = sqlstr & ",'" + manufacturers(i).Replace("'", "''") & "'"
                End If
            Next
            sqlstr = sqlstr + ")"
        End If

        ' The model code is a prefix match here, so "AB" finds "AB12" but not "XAB". The test is
        ' against String.Empty without trimming, so a value of spaces still adds a filter.
        If modelCode <> String.Empty Then
            If UseSQLLibrary Then
                sqlstr = sqlstr & " and ModelCode Like N'" & modelCode.Replace("'", "''") & "%'"
            Else
                sqlstr = sqlstr & " and ModelCode Like '" & modelCode.Replace("'", "''") & "%'"
            End If
        End If
        ' Turns the symbol into the list of linked model code IDs from GetLinkedModelCodeID. A VB
        ' Collection is 1-based, which is why the loop runs from 1 to Count.
        If symbolName.Trim <> String.Empty Then
            Dim col As Collection = GetLinkedModelCodeID(symbolName)
            sqlstr = sqlstr & " and ModelCodeID IN ("

            If Not col Is Nothing Then
                If col.Count <> 0 Then
                    For i As Integer = 1 To col.Count
                        If i <> 1 Then
                            sqlstr = sqlstr & ","
                        End If
                        sqlstr = sqlstr & col(i)
                    Next
                End If
            End If
            ' If no IDs are linked, the clause becomes "IN (NULL)". A comparison with NULL is
            ' never true, so the query returns no rows instead of ignoring the symbol filter.
            If col Is Nothing OrElse col.Count = 0 Then sqlstr = sqlstr & "NULL"
            sqlstr = sqlstr & ")"
        End If
        dt = FillUsingAdapterAndReturnDataTable(sqlstr, "ComponentData")
        ' Optional properties and datasheet data are added only to a non-empty table. The extra
        ' columns are therefore present only when at least one component matched.
        If dt.Rows.Count > 0 Then
            PopulateOptionalProperties(dt, compTypeId, False)
            PopulateDataSheet(dt)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Fetches components of one type filtered by manufacturers and linked symbol. It first tries a
    ''' model-code prefix match and, if that finds nothing, retries with a contains match, sorting
    ''' by ModelCode in both cases when a model code is given.
    ''' </summary>
    Public Function GetLinkedCompData(ByVal compTypeId As Integer, ByVal manufacturers As String(), ByVal modelCode As String, ByVal symbolName As String, ByVal libraryID As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        ' Retieve Components Data (Model Code, Description,Manufacturer and Optional Properties)
        Dim sqlstr As String
        Dim bckupSQLString As String
        Dim dt As DataTable

        ' Get Basic Component Information


        sqlstr = "Select ModelCodeID, ModelCode , Description, Manufacturer, BaseModel FROM Components,Manufacturer WHERE ComponentTypeID= " & compTypeId
        sqlstr = sqlstr & " and Components.ManufacturerID=Manufacturer.ManufacturerID"
        If manufacturers.Length = 1 Then
            If manufacturers(0).Trim <> String.Empty Then
                If UseSQLLibrary Then
                    sqlstr = sqlstr & " and manufacturer.Manufacturer=N'" & manufacturers(0).Replace("'", "''") & "'"
                Else
                    sqlstr = sqlstr & " and manufacturer.Manufacturer='" & manufacturers(0).Replace("'", "''") & "'"
                End If
            End If
        ElseIf manufacturers.Length > 1 Then
            If UseSQLLibrary Then
                sqlstr = sqlstr & " and manufacturer.Manufacturer IN (N'" & manufacturers(0).Replace("'", "''") & "'"
            Else
                sqlstr = sqlstr & " and manufacturer.Manufacturer IN ('" & manufacturers(0).Replace("'", "''") & "'"
            End If
            For i As Integer = 1 To manufacturers.Length - 1
                If UseSQLLibrary Then
                    sqlstr = sqlstr & ",N'" + manufacturers(i).Replace("'", "''") & "'"
                Else
                    sqlstr = sqlstr & ",'" + manufacturers(i).Replace("'", "''") & "'"
                End If
            Next
            sqlstr = sqlstr + ")"
        End If

        If symbolName.Trim <> String.Empty Then
            Dim col As Collection = GetLinkedModelCodeID(symbolName)
            sqlstr = sqlstr & " and ModelCodeID IN ("

            If Not col Is Nothing Then
                If col.Count <> 0 Then
                    For i As Integer = 1 To col.Count
                        If i <> 1 Then
                            sqlstr = sqlstr & ","
                        End If
                        sqlstr = sqlstr & col(i)
                    Next
                End If
            End If
            If col Is Nothing OrElse col.Count = 0 Then sqlstr = sqlstr & "NULL"
            sqlstr = sqlstr & ")"
        End If

        ' The query is saved here, after the manufacturer and symbol filters but before the
        ' model-code filter. The fallback then keeps those filters and replaces only the
        ' model-code condition.
        bckupSQLString = sqlstr
        If modelCode <> String.Empty Then
            If UseSQLLibrary Then
                sqlstr = sqlstr & " and ModelCode Like N'" & modelCode.Replace("'", "''") & "%'"
            Else
                sqlstr = sqlstr & " and ModelCode Like '" & modelCode.Replace("'", "''") & "%'"
            End If

            'Merge English,French And Chinesse Series
            sqlstr = sqlstr & " order by ModelCode"
        End If
        dt = FillUsingAdapterAndReturnDataTable(sqlstr, "ComponentData")

        ' The retry runs whenever the first query returned no rows, including when modelCode is
        ' empty. For "12" it changes Like '12%' to Like '%12%', so "AB12" is found on the second
        ' pass.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            sqlstr = bckupSQLString
            If modelCode <> String.Empty Then
                If UseSQLLibrary Then
                    sqlstr = sqlstr & " and ModelCode Like N'%" & modelCode.Replace("'", "''") & "%'"
                Else
                    sqlstr = sqlstr & " and ModelCode Like '%" & modelCode.Replace("'", "''") & "%'"
                End If
            End If

            'Merge English,French And Chinesse Series
            sqlstr = sqlstr & " order by ModelCode"
            dt = FillUsingAdapterAndReturnDataTable(sqlstr, "ComponentData")
        End If

        ' As in the application variant, the property and datasheet enrichment runs only on a
        ' non-empty result.
        If dt.Rows.Count > 0 Then
            PopulateOptionalProperties(dt, compTypeId, False)
            PopulateDataSheet(dt)
        End If

        Return dt
    End Function


    ''' <summary>
    ''' Single-manufacturer convenience overload that forwards to the array version, so it gets the
    ''' same prefix-then-contains fallback.
    ''' </summary>
    Public Function GetLinkedCompData(ByVal compTypeId As Integer, ByVal manufacturer As String, ByVal modelCode As String, ByVal symbolName As String, ByVal libraryID As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        ' Retieve Components Data (Model Code, Description,Manufacturer and Optional Properties)
        Dim manufacturers(0) As String
        manufacturers(0) = manufacturer

        Return GetLinkedCompData(compTypeId, manufacturers, modelCode, symbolName, libraryID, UnitType)
    End Function

    ''' <summary>
    ''' Returns a table named after TableName in every outcome. On an OleDbException the same table
    ''' is returned with whatever rows were loaded before the error, often none, so callers never
    ''' get Nothing from this helper.
    ''' </summary>
    Private Function FillUsingAdapterAndReturnDataTable(ByVal sqlselectCommand As String, ByVal TableName As String) As DataTable
        Dim dt As New DataTable(TableName)
        Try
            Using aDapter As New OleDbDataAdapter(sqlselectCommand, Me.oConn)
                ' DataAdapter.Fill opens oConn itself when it is closed and returns it to that
                ' state afterwards. Callers therefore do not need to open the connection first.
                aDapter.Fill(dt)

            End Using
            Return dt
        Catch ex As OleDb.OleDbException
            Return dt
        End Try
    End Function

    ''' <summary>
    ''' Search variant that converts the type ID with CInt, runs the prefix-then-contains lookup,
    ''' and then narrows the rows with FilterSearchResults using the parallel criteria and condition
    ''' arrays.
    ''' </summary>
    Public Function GetLinkedCompData(ByVal compTypeId As String, ByVal manufacturers As String(), ByVal modelCode As String, ByVal symbolName As String, ByVal libraryID As Integer, ByVal SearchCriteria As String(), ByVal SearchCondition As String(), ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        ' Retieve Components Data (Model Code, Description,Manufacturer and Optional Properties)
        Dim dtTemp As DataTable
        dtTemp = GetLinkedCompData(CInt(compTypeId), manufacturers, modelCode, symbolName, libraryID, UnitType)
        If dtTemp.Rows.Count > 0 Then
            FilterSearchResults(dtTemp, SearchCriteria, SearchCondition, "")
        End If

        Return dtTemp
    End Function

    ''' <summary>
    ''' Same as the array version but for one manufacturer, forwarding through the
    ''' single-manufacturer overload.
    ''' </summary>
    Public Function GetLinkedCompData(ByVal compTypeId As String, ByVal manufacturer As String, ByVal modelCode As String, ByVal symbolName As String, ByVal libraryID As Integer, ByVal SearchCriteria As String(), ByVal SearchCondition As String(), ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        ' Retieve Components Data (Model Code, Description,Manufacturer and Optional Properties)
        Dim dtTemp As DataTable
        dtTemp = GetLinkedCompData(CInt(compTypeId), manufacturer, modelCode, symbolName, libraryID, UnitType)
        If dtTemp.Rows.Count > 0 Then
            FilterSearchResults(dtTemp, SearchCriteria, SearchCondition, "")
        End If

        Return dtTemp
    End Function
    
    ''' <summary>
    ''' Converts every numeric property column of the table in place from the stored data unit
    ''' system to UnitType. Columns are matched to properties by their column name equalling a
    ''' property's InternalName.
    ''' </summary>
    Private Sub ChangeTableValuesToCurntUnit(ByRef oTempTable As DataTable, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType)
        Dim i As Integer
        Dim j As Integer

        Dim KeyName As String
        Dim oDs As DataTable
        Dim DataType As String
        Dim oRows() As DataRow
        Dim Precision As Integer

        ' Loads the property-to-type table once, then filters it in memory for each column with
        ' DataTable.Select instead of querying per column.
        oDs = GetPropertyandPropertydatatype()
        For i = 0 To oTempTable.Columns.Count - 1
            KeyName = oTempTable.Columns(i).ColumnName
            ' Columns with no matching property row, such as ModelCode or Manufacturer, get an
            ' empty DataType and are left untouched.
            oRows = oDs.Select("InternalName='" & KeyName & "'")

            If oRows.Length > 0 Then
                DataType = oRows(0).Item("PropertyType")
            Else
                DataType = String.Empty
            End If

            ' Only properties whose PropertyType is exactly "Number" are converted. The factor
            ' function also sets Precision through its ByRef argument before the values are
            ' rounded with it.
            If DataType = "Number" Then
                Dim UnitFactor As Double = GetDBUnitToCurntUnitConFactor(mvarHyDrawGenData, Precision, KeyName, UnitType)
                ' A factor of 1 skips the row loop entirely. Otherwise, with factor 2.5 and
                ' precision 1, a cell holding "3" becomes 7.5.
                If UnitFactor <> 1 Then
                    For j = 0 To oTempTable.Rows.Count - 1
                        If oTempTable.Rows(j).Item(i).ToString <> String.Empty Then
                            Dim dblPropertyValue As Double
                            ' Cells that are empty or do not parse as Double keep their original
                            ' value, so mixed or text entries survive the conversion.
                            If Double.TryParse(oTempTable.Rows(j).Item(i).ToString, dblPropertyValue) Then
                                oTempTable.Rows(j).Item(i) = System.Math.Round(dblPropertyValue * UnitFactor, Precision)
                            End If

                        End If
                    Next
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Converts a value entered in UnitType to the database unit system for numeric properties.
    ''' Non-numeric properties and unparseable text are returned unchanged, so the result is either
    ''' a rounded Double or the original String.
    ''' </summary>
    Private Function ConvertValueFromCurntUnitToDataBaseUnit(ByVal PropertyName As String, ByVal Value As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Object
        Dim Precision As Integer

        ' The numeric check decides before any unit lookup, so text properties never reach the
        ' factor lookup.
        If IsNumericProperty(PropertyName) Then
            Dim UnitFactor As Double = GetCurntUnitToDBUnitConFactor(Precision, PropertyName, UnitType)
            Dim dblPropertyValue As Double
            If Double.TryParse(Value, dblPropertyValue) Then
                Return System.Math.Round(dblPropertyValue * UnitFactor, Precision)
            Else
                Return Value
            End If
        Else
            Return Value
        End If

    End Function
    ''' <summary>
    ''' Looks up the default unit of the property's unit category in both the requested and the
    ''' stored data unit systems, and returns the factor from the requested unit to the stored one.
    ''' It returns 1 when both systems share the same default unit.
    ''' </summary>
    Private Function GetCurntUnitToDBUnitConFactor(ByRef Precision As Integer, ByVal PropertyName As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Double
        Dim currnetDataUnitType As HyDrawSystem.Utilities.EnumUnitType
        Dim oUnitCatID As Integer
        Dim defaultUnitType As Integer
        Dim DefaultUnitID As Integer

        ' The stored data unit system comes from mvarHyDrawGenData. Despite its name,
        ' defaultUnitType holds the default unit ID for that stored system.
        currnetDataUnitType = mvarHyDrawGenData.GetCurrentDataUnitType
        oUnitCatID = GetPropertyUnitCategoryID(PropertyName)
        DefaultUnitID = mvarHyDrawGenData.GetDefaultUnitID(oUnitCatID, UnitType)
        defaultUnitType = mvarHyDrawGenData.GetDefaultUnitID(oUnitCatID, currnetDataUnitType)

        Precision = mvarHyDrawGenData.GetUnitPrecision(defaultUnitType)
        Dim conFactor As Double = 1
        ' Precision is taken from the stored-system unit before this check, so it is set even when
        ' the factor stays 1.
        If DefaultUnitID <> defaultUnitType Then
            conFactor = mvarHyDrawGenData.GetUnitConversionFactor(DefaultUnitID, defaultUnitType)
        End If
        Return conFactor
    End Function

    ''' <summary>
    ''' Reverse of GetCurntUnitToDBUnitConFactor: it gives the factor from the stored data unit to
    ''' the requested UnitType. Precision is set through the ByRef argument from the requested unit
    ''' system.
    ''' </summary>
    Private Function GetDBUnitToCurntUnitConFactor(ByVal oHyDrawData As HyDrawGenData, ByRef Precision As Integer, ByVal PropertyName As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Double
        Dim currentDataUnitType As HyDrawSystem.Utilities.EnumUnitType
        Dim oUnitCatID As Integer
        Dim defaultCurntUnitID As Integer
        Dim DefaultDBUnitID As Integer
        Dim conFactor As Double

        currentDataUnitType = oHyDrawData.GetCurrentDataUnitType
        oUnitCatID = GetPropertyUnitCategoryID(PropertyName)
        ' Precision is assigned before the early return below, so callers always receive a
        ' rounding precision even when no conversion is needed.
        Precision = oHyDrawData.GetUnitPrecision(oUnitCatID, CStr(CInt(UnitType)))

        ' When the requested unit system is the stored one, the default-unit lookups are skipped
        ' and the factor is exactly 1.
        If currentDataUnitType = UnitType Then
            Return 1
        Else
            defaultCurntUnitID = oHyDrawData.GetDefaultUnitID(oUnitCatID, UnitType)
            DefaultDBUnitID = oHyDrawData.GetDefaultUnitID(oUnitCatID, currentDataUnitType)
            ' Different unit systems can still share a default unit in a category. In that case no
            ' conversion factor is fetched and the factor stays 1.
            If DefaultDBUnitID <> defaultCurntUnitID Then
                conFactor = oHyDrawData.GetUnitConversionFactor(DefaultDBUnitID, defaultCurntUnitID)
            Else
                conFactor = 1
            End If
        End If

        Return conFactor
    End Function
    ''' <summary>
    ''' Converts one stored value to UnitType using the factor and precision from
    ''' GetDBUnitToCurntUnitConFactor. Text that does not parse as a number is returned unchanged as
    ''' a String.
    ''' </summary>
    Private Function ConvertValueFromDBUnitToCurrentUnit(ByVal oHyDrawData As HyDrawGenData, ByVal PropertyName As String, ByVal Value As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As Object
        Dim Precision As Integer

        Dim oConFactor As Double = GetDBUnitToCurntUnitConFactor(oHyDrawData, Precision, PropertyName, UnitType)
        Dim dblPropertyValue As Double
        If Double.TryParse(Value, dblPropertyValue) Then
            Return System.Math.Round((CDbl(Value) * oConFactor), Precision)
        Else
            Return Value
        End If

    End Function
    ''' <summary>
    ''' Builds the property list for the property dialog. It resolves the application name to its
    ''' ID, then the component type to its ID, and creates one PropertySpec per row of the
    ''' design-properties table.
    ''' </summary>
    Public Function GetComponentDesignProperties(ByVal componentType As String, ByVal applicationType As String, ByVal unitType As HyDrawSystem.Utilities.EnumUnitType) As HyDrawSystem.Properties
        ' This Function Returns List of Properties. Used for Property Dialog 
        Dim oProperty As HyDrawSystem.PropertySpec
        Dim oProperties As New HyDrawSystem.Properties
        Dim applicationTypeId As Integer
        Dim componentTypeId As Integer
        Dim continueLoop As Integer

        applicationTypeId = mvarHyDrawGenData.GetApplicationID(applicationType)
        componentTypeId = GetCompTypeIDFromCompType(componentType, applicationTypeId)
        oProperty = New HyDrawSystem.PropertySpec
        'Get All the Properties whose PropertyDisplay=True for the Specified ComponentType and applicationType
        Dim dtProperties As DataTable = Me.GetComponentDesignProperties(CStr(componentTypeId))
        For continueLoop = 0 To dtProperties.Rows.Count - 1
            oProperty = New HyDrawSystem.PropertySpec
            oProperty.InternalName = dtProperties.Rows(continueLoop)("InternalName")
            oProperty.Displayable = CBool(dtProperties.Rows(continueLoop)("DisplayProperty"))
            oProperty.Visible = CBool(dtProperties.Rows(continueLoop)("IsVisible"))
            oProperty.SortKey = dtProperties.Rows(continueLoop)("SortKey")
            oProperty.Datatype = CInt(dtProperties.Rows(continueLoop)("PropertyDataType"))
            ' Only numeric properties show a unit. With Option Strict Off, the database values are
            ' converted implicitly into the PropertySpec fields.
            If oProperty.Datatype = HyDrawSystem.PropertySpec.EnumDataType.dtNumeric Then
                Dim unitCategory As Integer = dtProperties.Rows(continueLoop)("UnitCategory")
                Dim defaultUnit As String = mvarHyDrawGenData.GetDefaultUnit(unitCategory, unitType)
                ' A numeric property whose category has no default unit in this unit system keeps
                ' its plain display name. Otherwise "Pressure" with default unit "bar" becomes
                ' "Pressure {bar}".
                If defaultUnit.Trim() = String.Empty Then
                    oProperty.Name = dtProperties.Rows(continueLoop)("DisplayName")
                Else
                    oProperty.Name = dtProperties.Rows(continueLoop)("DisplayName") & " {" & defaultUnit & "}"
                End If
            Else
                oProperty.Name = dtProperties.Rows(continueLoop)("DisplayName")
            End If
            ' A new PropertySpec is created for each row, so each entry added to the collection is
            ' a separate object.
            oProperties.AddProperty(oProperty)
            oProperty = Nothing
        Next
        Return oProperties
    End Function
End Class
