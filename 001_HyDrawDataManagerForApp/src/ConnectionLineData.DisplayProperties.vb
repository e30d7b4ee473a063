' Creates and maintains the display-property schema for connection types, and provides lookups and
' edits for the pipe and tube catalogue. UpdateDatabaseForDisplayProperties creates three tables
' inside one transaction and, only after committing, seeds them from displayable model properties
' and then from design properties. Each seeded entry becomes a display-property row, an info row
' at PropIndex 1, and visible links to every connection type that already carries the source
' property. The remaining methods build SQL text and pass it to the class's shared query helpers.
' Line types and materials are given as names and resolved to IDs before any PipesNTubes query.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.IO.IsolatedStorage
Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel
Partial Public Class ConnectionLineData
    Implements IDisposable


    ''' <summary>
    ''' Returns False without running any CREATE statement if the transaction cannot be started.
    ''' Each failed CREATE rolls back the transaction opened here, so the three tables are committed
    ''' together or not at all.
    ''' </summary>
    Public Function UpdateDatabaseForDisplayProperties() As Boolean
        ' InternalName is UNIQUE, which is what lets GetDisplayPropertyIDByInternalName find
        ' exactly one row. A second AddDisplayProperty with the same internal name is rejected by
        ' the table, not by this class.
        Dim sql As String = "CREATE TABLE ConnectionDisplayProperties (PropertyID " & GetDataType("COUNTER") & " CONSTRAINT PrimaryKey PRIMARY KEY, InternalName " & GetDataType("TEXT(100)") & " UNIQUE, DisplayName " & GetDataType("TEXT(100)") & ")"
        Dim oTrans As OleDbTransaction = Nothing
        Try
            oTrans = oConn.BeginTransaction()
        Catch ex As Exception
            Return False
        End Try
        If (CommandExicuteNonQuery(sql, oTrans)) Then

            ' DisplayPropID holds a ConnectionDisplayProperties.PropertyID. PropertyID holds a
            ' model or design property ID, and isDesignProperty tells which. The table has no key,
            ' so later methods treat the pair DisplayPropID plus PropIndex as the identity of an
            ' entry.
            sql = "CREATE TABLE ConnectionDisplayPropertyInfo (DisplayPropID " & GetDataType("long") & ", PropertyID " & GetDataType("long") &
               ", isDesignProperty " & GetDataType("LOGICAL") & ", Prefix " & GetDataType("TEXT(20)") & ", Suffix " & GetDataType("TEXT(20)") &
               ", ShowUnit " & GetDataType("LOGICAL") & ", PropIndex " & GetDataType("Integer") & " )"
            If (CommandExicuteNonQuery(sql, oTrans)) Then

                ' In this link table PropertyID stores a display property ID, not a model or
                ' design property ID, as LinktConnectionTypeToDisplayProperty shows.
                sql = "CREATE TABLE LinkConnectionDisplayProperty (ConnectionTypeId " & GetDataType("long") & ", PropertyID  " & GetDataType("long") & ", isVisible " & GetDataType("LOGICAL") & ")"
                If (CommandExicuteNonQuery(sql, oTrans)) Then
                    ' Seeding starts only once the tables are committed. Model properties are
                    ' added before design properties, and neither seeding result changes the True
                    ' returned here.
                    oTrans.Commit()
                    oTrans.Dispose()
                    AddDisplayPropertiesForModelProperty()
                    AddDisplayPropertiesForDesignProperty()
                    Return True
                Else
                    oTrans.Rollback()
                    oTrans.Dispose()
                    Return False
                End If
            Else
                oTrans.Rollback()
                oTrans.Dispose()
                Return False
            End If
        Else
            oTrans.Rollback()
            oTrans.Dispose()
            Return False
        End If

    End Function


    ''' <summary>
    ''' Gives each displayable design property one display property with the same internal and
    ''' display name, one info row, and a visible link to each connection type listed for it in
    ''' LinkConnectionDesignProperty. Returns False at the first failed insert; rows written for
    ''' earlier properties stay in place.
    ''' </summary>
    Private Function AddDisplayPropertiesForDesignProperty() As Boolean
        Dim CompDesignProps As DataTable = GetDisplayableDesignProperties()
        For Each Prop As DataRow In CompDesignProps.Rows
            Dim propID As Integer = CType(Prop("PropertyID"), Integer)
            Dim propName As String = CType(Prop("InternalName"), String)
            Dim DisplayName As String = CType(Prop("DisplayName"), String)
            Dim propType As Integer = CType(Prop("PropertyDataType"), Integer)
            Dim ShowUnit As Boolean = False
            ' Only the Number PropertyDataType turns ShowUnit on. Every other type stores False.
            If propType = EnumPropertyDataType.Number Then ShowUnit = True

            If AddDisplayProperty(DisplayName, propName) = True Then
                ' The new PropertyID is read back by InternalName, which is a unique column.
                ' Two properties with the same DisplayName therefore still resolve to their own IDs.
                Dim DisPorpID As Integer = GetDisplayPropertyIDByInternalName(propName)
                ' The info row uses isDesignProperty True, empty prefix and suffix, and PropIndex
                ' 1. For example, a Number-type design property with PropertyID 7 gives
                ' (DisPorpID, 7, True, '', '', True, 1).
                If (AddDisplayPropertyInfo(DisPorpID, propID, True, String.Empty, String.Empty, ShowUnit, 1) = True) Then

                    ' Only connection types that already carry this design property receive the
                    ' new display property.
                    Dim CompTypes As DataTable = GetConnecTypesWithDesignProperty(propID)
                    For Each CompType As DataRow In CompTypes.Rows
                        Dim CompID As Integer = (CType(CompType("ConnectionTypeId"), Integer))
                        If LinktConnectionTypeToDisplayProperty(DisPorpID, CompID, True) = False Then
                            Return False
                        End If
                    Next
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Next
        Return True

    End Function
    ''' <summary>
    ''' Mirrors the design-property seeding, but reads ConnectionProperty, stores isDesignProperty
    ''' False and takes its connection types from LinkConnectionProperty. Because it runs first, a
    ''' design property that shares an InternalName with a model property fails the UNIQUE insert
    ''' and stops the design seeding.
    ''' </summary>
    Private Function AddDisplayPropertiesForModelProperty() As Boolean
        Dim CompProps As DataTable = GetDisplayableModelProperties()
        For Each Prop As DataRow In CompProps.Rows
            Dim propID As Integer = CType(Prop("PropertyID"), Integer)
            Dim propName As String = CType(Prop("InternalName"), String)
            Dim DisplayName As String = CType(Prop("DisplayName"), String)
            Dim propType As Integer = CType(Prop("PropertyDataType"), Integer)
            Dim ShowUnit As Boolean = False
            If propType = EnumPropertyDataType.Number Then ShowUnit = True

            If AddDisplayProperty(DisplayName, propName) = True Then
                Dim DisPorpID As Integer = GetDisplayPropertyIDByInternalName(propName)
                If (AddDisplayPropertyInfo(DisPorpID, propID, False, String.Empty, String.Empty, ShowUnit, 1) = True) Then

                    Dim CompTypes As DataTable = GetConnecTypesWithProperty(propID)
                    For Each CompType As DataRow In CompTypes.Rows
                        Dim CompID As Integer = (CType(CompType("ConnectionTypeId"), Integer))
                        If LinktConnectionTypeToDisplayProperty(DisPorpID, CompID, True) = False Then
                            Return False
                        End If
                    Next
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Next
        Return True

    End Function
    ''' <summary>
    ''' The parameter order differs from the column order: displayPropID goes into the PropertyID
    ''' column. For example, (12, 3, True) inserts ConnectionTypeId 3 and PropertyID 12.
    ''' </summary>
    Function LinktConnectionTypeToDisplayProperty(displayPropID As Integer, ConnectionTypeId As Integer, isVisible As Boolean)
        Dim sql As String = "Insert Into LinkConnectionDisplayProperty(ConnectionTypeId,PropertyID,isVisible) Values(" & ConnectionTypeId & "," & displayPropID & "," & GetBooleanValue(isVisible) & ")"
        Return TransactedCommandExicuteNonQuery(sql)
    End Function
    ''' <summary>
    ''' Each returned row carries only ConnectionTypeId, which the seeding loops read.
    ''' </summary>
    Public Function GetConnecTypesWithDesignProperty(ByVal PropertyID As Integer) As DataTable
        Dim sql As String = "Select ConnectionTypeId FROM  LinkConnectionDesignProperty Where PropertyId= " & PropertyID
        Return FillUsingAdapterAndReturnDataTable(sql, "ConnectionsWithDesignProperty")
    End Function
    Public Function GetConnecTypesWithProperty(ByVal PropertyID As Integer) As DataTable
        Dim sql As String = "Select ConnectionTypeId FROM  LinkConnectionProperty Where PropertyId= " & PropertyID
        Return FillUsingAdapterAndReturnDataTable(sql, "ConnectionsWithProperty")
    End Function

    ''' <summary>
    ''' The rows are sorted by DisplayName, so seeding inserts display properties in alphabetical
    ''' order.
    ''' </summary>
    Public Function GetDisplayableModelProperties() As DataTable
        Dim sql As String
        Dim isDisplay As Boolean = True
        sql = "Select * From ConnectionProperty where DisplayProperty = " & GetBooleanValue(isDisplay) & " order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(sql, "DisplayableProperties")
    End Function

    Public Function GetDisplayableDesignProperties() As DataTable
        Dim isDisplay As Boolean = True
        Dim sql As String = "Select * From ConnectionDesignProperty where DisplayProperty = " & GetBooleanValue(isDisplay) & " order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(sql, "DisplayableDesignProperties")
    End Function

    Public Function GetDisplayProperties() As DataTable
        Dim sql As String = "Select * FROM ConnectionDisplayProperties order by DisplayName"
        Return FillUsingAdapterAndReturnDataTable(sql, "DisplayProperties")
    End Function


    ''' <summary>
    ''' Doubling apostrophes keeps a name such as Pump's Flow a single SQL literal ('Pump''s Flow').
    ''' DisplayName has no UNIQUE constraint, unlike InternalName.
    ''' </summary>
    Public Function GetDisplayPropertyID(displayName As String) As Integer
        Dim sql As String = "Select PropertyID From ConnectionDisplayProperties Where DisplayName = '" & Replace(displayName, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sql)
    End Function

    ''' <summary>
    ''' InternalName is unique in this table, so at most one row matches.
    ''' </summary>
    Public Function GetDisplayPropertyIDByInternalName(InternalName As String) As Integer
        Dim sql As String = "Select PropertyID From ConnectionDisplayProperties Where InternalName = '" & Replace(InternalName, "'", "''") & "'"
        Return GetIntegerValueUsingCommandExecuteScalar(sql)
    End Function

    ''' <summary>
    ''' Builds the same INSERT as the overload below, but runs it on the caller's transaction. This
    ''' lets the row commit or roll back together with the caller's other work.
    ''' </summary>
    Public Function AddDisplayPropertyInfo(displayPropID As Integer, PropertyID As Integer, isDesignProp As Boolean, Prefix As String, Suffix As String, ShowUnit As Boolean, PropIndex As Integer, oTrans As OleDbTransaction)
        Dim sql As String = "Insert Into ConnectionDisplayPropertyInfo(DisplayPropID,PropertyID,isDesignProperty,Prefix,Suffix,ShowUnit,PropIndex) Values(" & displayPropID & "," & PropertyID & "," & GetBooleanValue(isDesignProp) & "," & AddQuotes(Prefix) & "," & AddQuotes(Suffix) & "," & GetBooleanValue(ShowUnit) & "," & PropIndex & ")"
        Return TransactedCommandExicuteNonQuery(sql, oTrans)
    End Function

    Public Function AddDisplayPropertyInfo(displayPropID As Integer, PropertyID As Integer, isDesignProp As Boolean, Prefix As String, Suffix As String, ShowUnit As Boolean, PropIndex As Integer)
        Dim sql As String = "Insert Into ConnectionDisplayPropertyInfo(DisplayPropID,PropertyID,isDesignProperty,Prefix,Suffix,ShowUnit,PropIndex) Values(" & displayPropID & "," & PropertyID & "," & GetBooleanValue(isDesignProp) & "," & AddQuotes(Prefix) & "," & AddQuotes(Suffix) & "," & GetBooleanValue(ShowUnit) & "," & PropIndex & ")"
        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' The parameters arrive as display name then internal name, but the column list puts
    ''' InternalName first. The values are swapped into place in the VALUES clause.
    ''' </summary>
    Public Function AddDisplayProperty(Name As String, IntName As String, oTrans As OleDbTransaction)
        Dim sql As String = "Insert Into ConnectionDisplayProperties(InternalName,DisplayName) Values(" & AddQuotes(IntName) & "," & AddQuotes(Name) & ")"
        Return TransactedCommandExicuteNonQuery(sql, oTrans)
    End Function

    Public Function AddDisplayProperty(Name As String, IntName As String)
        Dim sql As String = "Insert Into ConnectionDisplayProperties(InternalName,DisplayName) Values(" & AddQuotes(IntName) & "," & AddQuotes(Name) & ")"
        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Changes only DisplayName. InternalName is the lookup key, so IDs found by internal name stay
    ''' valid after a rename.
    ''' </summary>
    Public Function UpdateDisplayProperty(Name As String, internalName As String)
        Dim sql As String = "Update ConnectionDisplayProperties Set DisplayName =" & AddQuotes(Name) & " where InternalName = '" & Replace(internalName, "'", "''") & "'"

        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Same rename, keyed by the display property's own PropertyID.
    ''' </summary>
    Public Function UpdateDisplayProperty(Name As String, PropertyID As Integer)
        Dim sql As String = "Update ConnectionDisplayProperties Set DisplayName =" & AddQuotes(Name) & " where PropertyID =" & PropertyID & ""

        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Finds the entry by DisplayPropID and PropIndex and rewrites every other column; PropIndex
    ''' itself is never changed here. Prefix and Suffix are quoted inline with doubled apostrophes.
    ''' </summary>
    Public Function UpdateDisplayPropertyInfo(displayPropID As Integer, PropertyID As Integer, isDesignProp As Boolean, Prefix As String, Suffix As String, ShowUnit As Boolean, PropIndex As Integer)
        Dim sql As String = "Update ConnectionDisplayPropertyInfo Set PropertyID = " & PropertyID & ",isDesignProperty =" & GetBooleanValue(isDesignProp) & ",Prefix ='" & Replace(Prefix, "'", "''") & "',Suffix ='" & Replace(Suffix, "'", "''") & "',ShowUnit =" & GetBooleanValue(ShowUnit) & " where DisplayPropID = " & displayPropID & " and PropIndex =" & PropIndex
        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Looks the property up by display name and removes its info rows before the property row
    ''' itself. When no ID above 0 is found, nothing is deleted and the Boolean default False is
    ''' returned.
    ''' </summary>
    Public Function DeleteDisplayProperty(PropName As String) As Boolean
        Dim PropID As Integer = GetDisplayPropertyID(PropName)
        If (PropID > 0) Then
            ' The result of the info deletion is discarded; only the final DELETE decides the
            ' return value.
            Call DeleteDisplayPropertyInfo(PropID)
            Dim sql As String = "Delete From ConnectionDisplayProperties where PropertyID = " & PropID
            Return TransactedCommandExicuteNonQuery(sql)
        End If
    End Function

    ''' <summary>
    ''' Removes a single entry; the overload below removes every entry of the display property.
    ''' </summary>
    Public Function DeleteDisplayPropertyInfo(DisplayPropID As Integer, PropertyIndex As Integer) As Boolean
        Dim sql As String = "Delete From ConnectionDisplayPropertyInfo where DisplayPropID = " & DisplayPropID & " and PropIndex =" & PropertyIndex
        Return TransactedCommandExicuteNonQuery(sql)
    End Function
    Public Function DeleteDisplayPropertyInfo(DisplayPropID As Integer) As Boolean
        Dim sql As String = "Delete From ConnectionDisplayPropertyInfo where DisplayPropID = " & DisplayPropID
        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Matches on the same DisplayPropID and PropIndex pair that UpdateDisplayPropertyInfo uses; a
    ''' scalar of 0 is read as no entry.
    ''' </summary>
    Public Function DisplayPropertyInfoExist(DisplayPropID As Integer, PropertyIndex As Integer) As Boolean
        Dim sql As String = "Select * From ConnectionDisplayPropertyInfo where DisplayPropID = " & DisplayPropID & " and PropIndex =" & PropertyIndex
        Dim val As Integer = GetIntegerValueUsingCommandExecuteScalar(sql)
        If val = 0 Then
            Return False
        Else
            Return True
        End If
    End Function


    Public Function GetDisplayPropertyInfo(displayPropID As Integer) As DataTable
        ' Ordering by PropIndex returns the entries in their display order.
        Dim sql As String = "Select * From ConnectionDisplayPropertyInfo where DisplayPropID = " & displayPropID & " order by PropIndex"
        Return FillUsingAdapterAndReturnDataTable(sql, "DisplayPropertyInfo")
    End Function

    ''' <summary>
    ''' Joins the link table to both ends. ConnectionType only confirms that the type exists, and
    ''' isVisible is not filtered, so hidden links are listed too.
    ''' </summary>
    Public Function GetConnectionLinkedDisplayProperties(ByVal ConnID As Integer) As DataTable
        Dim sql As String = "Select ConnectionDisplayProperties.PropertyID, ConnectionDisplayProperties.InternalName,ConnectionDisplayProperties.DisplayName FROM ConnectionDisplayProperties, ConnectionType,LinkConnectionDisplayProperty"
        sql &= " Where ConnectionType.ConnectionTypeID =" & ConnID & " And LinkConnectionDisplayProperty.ConnectionTypeID = ConnectionType.ConnectionTypeID And LinkConnectionDisplayProperty.PropertyID = ConnectionDisplayProperties.PropertyID"
        Return FillUsingAdapterAndReturnDataTable(sql, "ComponetDisplayProperties")
    End Function


    ''' <summary>
    ''' Removes one link; the display property and its info rows remain.
    ''' </summary>
    Public Function DeleteDisplayPropertyConnectionTypelink(compTypeID As Integer, propertyID As Integer) As Boolean

        Dim sql As String = "Delete From LinkConnectionDisplayProperty Where ConnectionTypeID = " & compTypeID & " and PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(sql)

    End Function

    ''' <summary>
    ''' A count of 0 means not linked; any other count means linked.
    ''' </summary>
    Public Function IsDisplayPropertyLinkedToConnectionType(conntypeID As Integer, PropertyID As Integer) As Boolean
        Dim sql As String = "Select Count(*) From LinkConnectionDisplayProperty where  ConnectionTypeID =" & conntypeID & " and PropertyID = " & PropertyID
        Dim value As Integer = GetIntegerValueUsingCommandExecuteScalar(sql)
        If (value) = 0 Then Return False
        Return True
    End Function


#Region "PipeandTube Adding"
    ''' <summary>
    ''' Material and line type are resolved to IDs first. ID is written through a fixed culture
    ''' rather than the thread's culture, so the SQL decimal separator does not depend on the user's
    ''' locale. The ID match is exact equality.
    ''' </summary>
    Public Function isPipeOrTubeExists(Linetype As String, Material As String, NominalSize As String, ID As Double) As Boolean

        Dim Matid As String = GetPTMaterialID(Material)
        Dim lintid As Integer = GetLineTypeID(Linetype)
        Dim sql As String = "Select count (*) From PipesNTubes where LineTypeID =" & lintid & " and MaterialID =" & Matid & " and NominalSize =" & AddQuotes(NominalSize) & " and ID =" & ID.ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-EN"))
        Return GetBooleanValueUsingCommandExecuteScalar(sql)
    End Function

    ''' <summary>
    ''' Uses the same exact-match filter as isPipeOrTubeExists, but returns LineID instead of a
    ''' count.
    ''' </summary>
    Public Function GetPipeOrTubeID(Linetype As String, Material As String, NominalSize As String, ID As Double) As Integer

        Dim Matid As String = GetPTMaterialID(Material)
        Dim lintid As Integer = GetLineTypeID(Linetype)
        Dim sql As String = "Select LineID From PipesNTubes where LineTypeID =" & lintid & " and MaterialID =" & Matid & " and NominalSize =" & AddQuotes(NominalSize) & " and ID =" & ID.ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-EN"))
        Return GetIntegerValueUsingCommandExecuteScalar(sql)
    End Function
    ''' <summary>
    ''' An empty LineType still filters, on LineTypeID 1, whereas an empty Material adds no material
    ''' filter. ID and pressure are minimums, and a value of 0 or less skips that filter.
    ''' </summary>
    Public Function SelectPipeOrTubeByPressureAndID(LineType As String, Material As String, ID As Double, pressure As Double, UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable

        Dim sql As String = "Select Material,RatedPressure,NominalSize,ID,OD,WallThickness From PipesNTubes, ConnectionLineType,PipeNTubeMaterial"

        sql = sql & " where PipesNTubes.LineTypeID= ConnectionLineType.LineTypeID and  PipesNTubes.MaterialID = PipeNTubeMaterial.MaterialID"

        Dim LintID As Integer = 1
        If LineType <> String.Empty Then LintID = GetLineTypeID(LineType)
        sql = sql & " and  PipesNTubes.LineTypeID = " & LintID
        If Material <> String.Empty Then
            Dim MatID As String = GetPTMaterialID(Material)
            sql = sql & " and  PipesNTubes.MaterialID = " & MatID
        End If
        ' Precision is used as the number of decimal places for Math.Round. It is 0, which rounds
        ' to whole numbers, unless the conversion call sets it.
        Dim Precision As Integer
        Dim CurrentInchFactor As Double
        Dim CurrentUnitType As HyDrawSystem.Utilities.EnumUnitType = mvarHyDrawGenData.GetCurrentDataUnitType
        ' When the caller's unit type differs from the current data unit type, the value is scaled
        ' by the returned factor and rounded to Precision places. For example, ID 10 with factor
        ' 0.25 and Precision 2 becomes 2.5.
        If (ID > 0) Then
            If (CurrentUnitType <> UnitType) Then
                CurrentInchFactor = GetCurntUnitToDBUnitConFactor(mvarHyDrawGenData, Precision, "ID", UnitType)
                ID = Math.Round(ID * CurrentInchFactor, Precision)
            End If
            sql = sql & " and  PipesNTubes.ID >= " & ID.ToString(System.Globalization.CultureInfo.InvariantCulture)

        End If
        If (pressure > 0) Then
            If (CurrentUnitType <> UnitType) Then
                CurrentInchFactor = GetCurntUnitToDBUnitConFactor(mvarHyDrawGenData, Precision, "RatedPressure", UnitType)
                pressure = Math.Round(pressure * CurrentInchFactor, Precision)
            End If
            sql = sql & " and  PipesNTubes.RatedPressure >= " & pressure.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' Sorting by ID then RatedPressure puts first the smallest bore that meets both minimums.
        sql = sql & " order by ID,RatedPressure"
        Dim oDt As DataTable
        oDt = (FillUsingAdapterAndReturnDataTable(sql, "LineType"))

        Return oDt
    End Function


    ''' <summary>
    ''' Builds the same filters as SelectPipeOrTubeByPressureAndID but never converts units. ID and
    ''' pressure are compared exactly as passed.
    ''' </summary>
    Public Function SelectPipeOrTubeByPressureAndIDForApps(LineType As String, Material As String, ID As Double, pressure As Double, UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable

        Dim sql As String = "Select Material,RatedPressure,NominalSize,ID,OD,WallThickness From PipesNTubes, ConnectionLineType,PipeNTubeMaterial"

        sql = sql & " where PipesNTubes.LineTypeID= ConnectionLineType.LineTypeID and  PipesNTubes.MaterialID = PipeNTubeMaterial.MaterialID"

        Dim LintID As Integer = 1
        If LineType <> String.Empty Then LintID = GetLineTypeID(LineType)
        sql = sql & " and  PipesNTubes.LineTypeID = " & LintID
        If Material <> String.Empty Then
            Dim MatID As String = GetPTMaterialID(Material)
            sql = sql & " and  PipesNTubes.MaterialID = " & MatID
        End If
        If (ID > 0) Then sql = sql & " and  PipesNTubes.ID >= " & ID.ToString(System.Globalization.CultureInfo.InvariantCulture)
        If (pressure > 0) Then sql = sql & " and  PipesNTubes.RatedPressure >= " & pressure.ToString(System.Globalization.CultureInfo.InvariantCulture)

        sql = sql & " order by ID,RatedPressure"
        Dim oDt As DataTable
        oDt = (FillUsingAdapterAndReturnDataTable(sql, "LineType"))

        Return oDt
    End Function

    Public Function DeletePipeOrTube(LineID As Integer) As Boolean
        Dim sql As String = "Delete From PipesNTubes where LineID =" & LineID
        Return TransactedCommandExicuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' A material that is not found (ID 0) is added and then looked up again, so new materials are
    ''' created on demand. Line types are only looked up and never created here.
    ''' </summary>
    Public Function AddPipeOrTube(LineType As String, Material As String, RatedPressure As Double, NominalSize As String, ID As Double, OD As Double, WallThickness As Double) As Double
        Dim PTMaterialID As String = GetPTMaterialID(Material)
        Dim LintypeID As Integer = GetLineTypeID(LineType)
        If PTMaterialID = 0 Then
            If AddPTMaterial(Material) Then PTMaterialID = GetPTMaterialID(Material)
        End If
        Dim sql As String = " Insert into PipesNTubes (LineTypeID,MaterialID,RatedPressure,NominalSize,ID,OD,WallThickness) "
        sql = sql & " Values(" & LintypeID & "," & PTMaterialID & "," & AddQuotes(RatedPressure) & "," & AddQuotes(NominalSize) & "," & AddQuotes(ID) & "," & AddQuotes(OD) & "," & AddQuotes(WallThickness) & ")"
        ' The command result is returned converted to Double.
        Return CDbl(TransactedCommandExicuteNonQuery(sql))
    End Function

    ''' <summary>
    ''' Inserts only line type, material, pressure and nominal size. The ID, OD and WallThickness
    ''' columns get whatever the table supplies, and a missing material is not created here.
    ''' </summary>
    Public Function AddPipeOrTubeImport(LineType As String, Material As String, RatedPressure As Double, NominalSize As String) As Double
        Dim PTMaterialID As String = GetPTMaterialID(Material)
        Dim LintypeID As Integer = GetLineTypeID(LineType)
        Dim sql As String = " Insert into PipesNTubes (LineTypeID,MaterialID,RatedPressure,NominalSize) "
        sql = sql & " Values(" & LintypeID & "," & PTMaterialID & "," & AddQuotes(RatedPressure) & "," & AddQuotes(NominalSize) & ")"
        Return CDbl(TransactedCommandExicuteNonQuery(sql))
    End Function


    ''' <summary>
    ''' Overwrites every column of the row with the given LineID. A missing material is created
    ''' first, in the same way as in AddPipeOrTube.
    ''' </summary>
    Public Function UpdatePipeOrTube(LineID As Integer, LineType As String, Material As String, RatedPressure As Double, NominalSize As String, ID As Double, OD As Double, WallThickness As Double) As Double
        Dim PTMaterialID As String = GetPTMaterialID(Material)
        Dim LintypeID As Integer = GetLineTypeID(LineType)
        If PTMaterialID = 0 Then
            If AddPTMaterial(Material) Then PTMaterialID = GetPTMaterialID(Material)
        End If
        Dim sql As String = " Update PipesNTubes set LineTypeID = " & LintypeID & ",MaterialID = " & PTMaterialID & ",RatedPressure =" & AddQuotes(RatedPressure) & ",NominalSize =" & AddQuotes(NominalSize) & ",ID =" & AddQuotes(ID) & ",OD=" & AddQuotes(OD) & ",WallThickness=" & AddQuotes(WallThickness)
        sql = sql & " where LineID = " & LineID

        Return CDbl(TransactedCommandExicuteNonQuery(sql))
    End Function

    ''' <summary>
    ''' Matches the internal name first. If that yields 0, the same query is rerun against the
    ''' LineType column, so either name is accepted. Returns 0 when neither matches.
    ''' </summary>
    Public Function GetLineTypeID(LineType As String) As Integer
        Dim LintypeID As Integer = 0
        Dim sql As String = "Select LineTypeID From ConnectionLineType where LineTypeInternalName =" & AddQuotes(LineType)
        LintypeID = (GetIntegerValueUsingCommandExecuteScalar(sql))
        If LintypeID = 0 Then
            sql = sql.Replace("LineTypeInternalName", "LineType")
            LintypeID = (GetIntegerValueUsingCommandExecuteScalar(sql))
        End If
        Return LintypeID
    End Function

    ''' <summary>
    ''' Returns 0 when no row matches, and AddPipeOrTube and UpdatePipeOrTube rely on that value.
    ''' </summary>
    Public Function GetPTMaterialID(Material As String) As Integer
        Dim sql As String = "Select MaterialID From PipeNTubeMaterial where Material =" & AddQuotes((Material))
        Return (GetIntegerValueUsingCommandExecuteScalar(sql))
    End Function

    Public Function PTMaterialExists(Material As String) As Boolean
        Dim sql As String = "Select  Count(*) From PipeNTubeMaterial where Material =" & AddQuotes((Material))
        Return (GetBooleanValueUsingCommandExecuteScalar(sql))
    End Function

    Public Function AddPTMaterial(Material As String) As Boolean
        Dim sql As String = " Insert into PipeNTubeMaterial ( Material) values(" & AddQuotes(Material) & ")"
        Return (TransactedCommandExicuteNonQuery(sql))
    End Function

    Public Function DeletePTMAterial(Material As String) As Boolean
        Dim sql As String = "Delete from PipeNTubeMaterial where Material =" & AddQuotes((Material))
        Return (TransactedCommandExicuteNonQuery(sql))
    End Function

    ''' <summary>
    ''' Reports whether any PipesNTubes row still refers to the material's ID.
    ''' </summary>
    Public Function IsMaterialInuse(Material As String) As Boolean
        Dim MatID As String = GetPTMaterialID(Material)
        Dim sql As String = "Select  Count(*) From PipesNTubes where MaterialID =" & MatID
        Return (GetBooleanValueUsingCommandExecuteScalar(sql))
    End Function

    Public Function GetLineTyes() As DataTable
        Dim sql As String = "Select * From ConnectionLineType order by LineType"
        Return FillUsingAdapterAndReturnDataTable(sql, "Materials")
    End Function
    ''' <summary>
    ''' Appends % as a prefix wildcard; for example Ste matches every material starting with Ste.
    ''' </summary>
    Public Function GetLikePTMaterials(MaterialLike As String) As DataTable
        Dim sql As String = "Select Material From PipeNTubeMaterial where Material Like '" & Replace(MaterialLike, "'", "''") & "%'"
        Return (FillUsingAdapterAndReturnDataTable(sql, "MaterialsLike"))
    End Function
    Public Function GetPTMaterials() As DataTable
        Dim sql As String = "Select * From PipeNTubeMaterial order by Material"
        Return (FillUsingAdapterAndReturnDataTable(sql, "Materials"))
    End Function

    ''' <summary>
    ''' Returns the distinct materials used by pipes of the line type. The internal name is tried
    ''' first, and when that gives no rows the subquery is rerun on the LineType column.
    ''' </summary>
    Public Function GetPipeOrTubeMaterials(ByVal LineType As String) As DataTable
        Dim oReturnDt As New DataTable
        Dim sql As String = "Select distinct Material From PipeNTubeMaterial,PipesNTubes where  PipesNTubes.MaterialID =PipeNTubeMaterial.MaterialID and PipesNTubes.LineTypeID  = "
        sql = sql & " (Select LineTypeID From ConnectionLineType where LineTypeInternalName ='" & Replace(LineType, "'", "''") & "')"

        sql = sql & " order by Material"
        oReturnDt = (FillUsingAdapterAndReturnDataTable(sql, LineType & " Materials"))
        If oReturnDt Is Nothing OrElse oReturnDt.Rows.Count = 0 Then
            sql = sql.Replace("LineTypeInternalName", "LineType")
            oReturnDt = (FillUsingAdapterAndReturnDataTable(sql, LineType & " Materials"))

        End If
        Return oReturnDt
    End Function

    ''' <summary>
    ''' Renames the material in place; its MaterialID is kept, so the pipes that use it follow the
    ''' new name.
    ''' </summary>
    Public Function UpdateMaterial(OldMaterial As String, NewMaterial As String) As Boolean
        Dim sql As String = "Update PipeNTubeMaterial Set Material=" & AddQuotes((NewMaterial)) & " Where Material =" & AddQuotes((OldMaterial))
        Return (TransactedCommandExicuteNonQuery(sql))
    End Function

#End Region
End Class
