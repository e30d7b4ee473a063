' Writes component data and removes components, property definitions, links, documents and list
' values from the component database, mostly by building SQL text and running it through
' TransactedCommandExicuteNonQuery. Multi-step deletes run their steps in a fixed order: link rows
' that point at a record are removed before the record itself, and property definitions are
' removed before their value tables are dropped. DeleteCompType, DeleteModelProperty and
' DeleteDesignProperty instead open one OleDbTransaction on the shared oConn and pass it to
' CommandExicuteNonQuery. They commit only after every step succeeds and roll back on the first
' failure. Unit and data-type lookups resolve a property's IDs and then ask the shared
' mvarHyDrawGenData for the unit or type name, and user-facing text comes from oResManager.
Imports System.Data
Imports System.Data.OleDb
Imports HyDrawSystem.Utilities
Imports HyDrawSystem
Imports VestLocalization
Imports HyDrawLibraryManager_AddGeometry


Partial Public Class ComponentData
    Implements IDisposable


#Region " WCF Update related stuff "



    ''' <summary>
    ''' Each property is routed by internal name. The four columns ModelCode, Manufacturer,
    ''' Description and BaseModel go to UpdateMandatoryProperty, and every other property goes to
    ''' UpdatePropertyValue, each keyed by the model's ID as text. Any exception ends the loop and
    ''' returns False, so properties later in the array are not written.
    ''' </summary>
    Public Function UpdateComponentDataWCF(ByVal oCompData As HyDrawSystem.PropertySpec(), ByVal IDModelCode As Integer, ByRef strMsg As String, ByVal UnitType As EnumUnitType) As Boolean
        Try
            Dim oPropertySpec As HyDrawSystem.PropertySpec
            For i As Integer = 0 To oCompData.Length - 1
                oPropertySpec = oCompData(i)
                If oPropertySpec.InternalName = "ModelCode" Or oPropertySpec.InternalName = "Manufacturer" Or oPropertySpec.InternalName = "Description" Or oPropertySpec.InternalName = "BaseModel" Then
                    UpdateMandatoryProperty(oPropertySpec.InternalName, CStr(IDModelCode), oPropertySpec.Value)
                Else
                    UpdatePropertyValue(oPropertySpec.InternalName, CStr(IDModelCode), oPropertySpec.Value)

                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' A unit category ID of 0 means the property has no unit, so the caller gets String.Empty
    ''' instead of a lookup. Any other ID is turned into the default unit name for the requested
    ''' unit system by mvarHyDrawGenData.
    ''' </summary>
    Public Function GetPropertyUnits(ByVal InternalName As String, ByVal UnitType As EnumUnitType) As String

        Dim nUnitId As Integer = GetPropertyUnitCategoryID(InternalName)
        If nUnitId <> 0 Then
            Dim sDefaultUnit As String = mvarHyDrawGenData.GetDefaultUnit(nUnitId, UnitType)
            Return sDefaultUnit
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Same logic as GetPropertyUnits, but the category is read from the design-property
    ''' definitions rather than the model-property ones.
    ''' </summary>
    Public Function GetDesignPropertyUnits(ByVal InternalName As String, ByVal UnitType As EnumUnitType) As String

        Dim nUnitId As Integer = GetDesignPropertyUnitCategoryID(InternalName)
        If nUnitId <> 0 Then
            Dim sDefaultUnit As String = mvarHyDrawGenData.GetDefaultUnit(nUnitId, UnitType)
            Return sDefaultUnit
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Resolves the property's data-type ID and compares that type's name with "Currency" while
    ''' ignoring case. The name lookup uses the HyDrawGenData passed in rather than the class's own
    ''' mvarHyDrawGenData.
    ''' </summary>
    Public Function IsPropertyCurencyType(ByRef dataHyDraw As HyDrawGenData, ByVal InternalName As String) As Boolean

        Dim sCurrencyType As String = "Currency"
        Dim nPropDataTypeID As Integer = GetPropertyDataTypeID(InternalName)

        If dataHyDraw.GetPropertyTypeByID(nPropDataTypeID).ToLower = sCurrencyType.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Works on a data-type ID the caller already has and needs no lookup; only ID 3 counts as
    ''' currency here.
    ''' </summary>
    Public Function IsPropertyCurencyType(ByVal PropDataType As Integer) As Boolean

        Dim sCurrencyType As Integer = 3
        If PropDataType = sCurrencyType Then
            Return True
        Else
            Return False
        End If


    End Function


    ''' <summary>
    ''' Same check as the overload above, but it uses the class's own mvarHyDrawGenData to turn the
    ''' type ID into a name.
    ''' </summary>
    Public Function IsPropertyCurencyType(ByVal InternalName As String) As Boolean

        Dim sCurrencyType As String = "Currency"
        Dim nPropDataTypeID As Integer = GetPropertyDataTypeID(InternalName)

        If Me.mvarHyDrawGenData.GetPropertyTypeByID(nPropDataTypeID).ToLower = sCurrencyType.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Looks up the type name and compares it with "Number" ignoring case, so "number" and "NUMBER"
    ''' both match.
    ''' </summary>
    Public Function IsNumericProperty(ByVal InternalName As String) As Boolean

        Dim sNumberType As String = "Number"
        Dim nPropDataTypeID As Integer = GetPropertyDataTypeID(InternalName)

        If Me.mvarHyDrawGenData.GetPropertyTypeByID(nPropDataTypeID).ToLower = sNumberType.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Data-type ID form of the numeric check: only ID 2 returns True.
    ''' </summary>
    Public Function IsNumericPropertyByDataType(ByVal oDataType As Integer) As Boolean

        Dim optNumberDataType As Integer = 2

        If optNumberDataType = oDataType Then
            Return True
        Else
            Return False
        End If

    End Function
    Public Function IsNumericProperty(ByRef dataHyDraw As HyDrawGenData, ByVal InternalName As String) As Boolean

        Dim sNumberType As String = "Number"
        Dim nPropDataTypeID As Integer = GetPropertyDataTypeID(InternalName)

        If dataHyDraw.GetPropertyTypeByID(nPropDataTypeID).ToLower = sNumberType.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Compares the type name with "Yes/No" ignoring case; the slash is part of the name that has
    ''' to match.
    ''' </summary>
    Public Function IsYesNoProperty(ByVal InternalName As String) As Boolean

        Dim sYesNoType As String = "Yes/No"
        Dim nPropDataTypeID As Integer = GetPropertyDataTypeID(InternalName)

        If Me.mvarHyDrawGenData.GetPropertyTypeByID(nPropDataTypeID).ToLower = sYesNoType.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function IsYesNoProperty(ByRef dataHyDraw As HyDrawGenData, ByVal InternalName As String) As Boolean

        Dim sYesNoType As String = "Yes/No"
        Dim nPropDataTypeID As Integer = GetPropertyDataTypeID(InternalName)

        If dataHyDraw.GetPropertyTypeByID(nPropDataTypeID).ToLower = sYesNoType.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Data-type ID form of the Yes/No check: only ID 4 returns True.
    ''' </summary>
    Public Function IsYesNoProperty(ByVal DataType As Integer) As Boolean

        Dim nYesNoType As Integer = 4

        If nYesNoType = DataType Then
            Return True
        Else
            Return False
        End If

    End Function

    ''''''''''''''''''''''''' By PropID '''''''''''''

    Public Function IsNumericProperty(ByRef dataHyDraw As HyDrawGenData, ByVal PropID As Integer) As Boolean

        Dim sNumberType As String = "Number"
        Dim nPropDataTypeID As Integer = GetPropertyDataTypeID(PropID)

        ' This overload and the next resolve the data type from a numeric property ID instead of
        ' an internal name; the name comparison is the same.
        If dataHyDraw.GetPropertyTypeByID(nPropDataTypeID).ToLower = sNumberType.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function IsNumericProperty(ByVal PropID As Integer) As Boolean

        Dim sNumberType As String = "Number"
        Dim nPropDataTypeID As Integer = GetPropertyDataTypeID(PropID)

        If Me.mvarHyDrawGenData.GetPropertyTypeByID(nPropDataTypeID).ToLower = sNumberType.ToLower Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Mandatory properties are columns of the Components row, so they are gathered into one UPDATE
    ''' that runs at the end. Other properties are written one at a time as soon as they are
    ''' reached. The first helper that returns False ends the method with False, and any exception
    ''' fills strMsg with its message plus localized text and returns False.
    ''' </summary>
    Public Function UpdateComponentData(ByVal oCompData As HyDrawSystem.Properties, ByVal IDModelCode As Integer, ByRef strMsg As String, ByVal UnitType As EnumUnitType, Optional ByVal HyDrawCall As Boolean = False) As Boolean

        Try

            Dim oPropertySpec As HyDrawSystem.PropertySpec
            Dim sSQLUpdateComp As String = "Update Components Set "
            Dim sSQLUpdateCompwhere As String = ""
            Dim dtProps As DataTable
            ' The property definitions are read once before the loop so that each property is
            ' matched in memory, not by a query per property.
            dtProps = Me.GetProperties
            For i As Integer = 0 To oCompData.PropertyCount - 1


                oPropertySpec = oCompData.Item(i)
                If oPropertySpec.InternalName = "ModelCode" Or oPropertySpec.InternalName = "Manufacturer" Or oPropertySpec.InternalName = "Description" Or oPropertySpec.InternalName = "BaseModel" Then
                    ' A mandatory value must fit its Components column. The maximum length comes
                    ' from the schema row's CHARACTER_MAXIMUM_LENGTH, and 255 is used when no
                    ' schema row is returned.
                    Dim dtMaxLength As DataTable = GetComponentsLength("Components", oPropertySpec.InternalName)
                    Dim nLength As String
                    If Not dtMaxLength Is Nothing AndAlso dtMaxLength.Rows.Count > 0 Then
                        nLength = CStr(dtMaxLength.Rows(0)("CHARACTER_MAXIMUM_LENGTH"))
                    Else
                        nLength = "255"
                    End If
                    Dim nLengthInt As Integer = CInt(nLength)
                    ' sSQLUpdateCompwhere starts empty and is handed to UpdateMandatoryProperty
                    ' for each mandatory field, along with the length limit. The single Components
                    ' update below runs only if it is no longer empty.
                    If UpdateMandatoryProperty(oPropertySpec.InternalName, CStr(IDModelCode), oPropertySpec.Value, sSQLUpdateCompwhere, oPropertySpec.Name, oPropertySpec.Datatype, nLengthInt) = False Then
                        Return False
                    End If
                Else
                    ' Single quotes are doubled for the DataTable filter expression, e.g. internal
                    ' name A'B gives the filter InternalName ='A''B'. A Nothing name becomes "",
                    ' which matches nothing.
                    Dim dr() As DataRow = dtProps.Select("InternalName ='" & If(oPropertySpec.InternalName, "").Replace("'", "''") & "'")
                    ' Only when HyDrawCall is set, Number and Currency values pass through
                    ' ConvertCommaDecimalToDot. The result is written back into the caller's
                    ' oCompData item.
                    If HyDrawCall Then
                        If oCompData.Item(i).Datatype = PropertySpec.EnumDataType.Number Or oCompData.Item(i).Datatype = PropertySpec.EnumDataType.Currency Then
                            oCompData.Item(i).Value = ConvertCommaDecimalToDot(oCompData.Item(i).Value)
                        End If

                    End If
                    ' If the property definition was found, its rows are passed along so the
                    ' helper does not have to look it up again. Otherwise the code falls back to
                    ' UpdatePropertyValue, whose result is not checked.
                    If dr.Length > 0 Then
                        If UpdatePropertyValueNew(dr, oPropertySpec.InternalName, CStr(IDModelCode), oPropertySpec.Value,
                                               oPropertySpec.Datatype, oPropertySpec.Name) = False Then
                            Return False
                        End If
                    Else
                        UpdatePropertyValue(oPropertySpec.InternalName, CStr(IDModelCode), oPropertySpec.Value, oPropertySpec.Datatype)
                    End If

                End If
            Next

            ' The update targets one model by ModelCodeID. It is sent only when a mandatory field
            ' was set, and a failed update returns False.
            Dim sSQLUpdateCompWhereClause As String = " Where ModelCodeID = " & IDModelCode
            Dim sSQLUpdate As String = sSQLUpdateComp & sSQLUpdateCompwhere & sSQLUpdateCompWhereClause


            ' With no mandatory fields in the input, the fragment stays empty and no UPDATE is
            ' sent; the method still returns True.
            If sSQLUpdateCompwhere <> "" Then
                If TransactedCommandExicuteNonQuery(sSQLUpdate) = False Then
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            strMsg = ex.Message & "  " & oResManager.GetString("ErrorOccurredWhileUpdatingComponentProperties") '"Error occurred while updating Component Properties"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlinks every property from the component type by removing its ComponentProperties rows; the
    ''' property definitions remain.
    ''' </summary>
    Public Function DeleteCompTypelink(ByVal compTypeID As Integer) As Boolean
        Dim sSQLUpdateCompProp As String = "Delete From ComponentProperties Where ComponentTypeID = " & compTypeID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateCompProp)
    End Function

    Public Function DeleteModelPropertyCompTypelink(ByVal compTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim sSQLUpdateCompProp As String = "Delete From ComponentProperties Where ComponentTypeID = " & compTypeID & " and PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateCompProp)
    End Function

    Public Function DeleteDesignPropertyCompTypelink(ByVal compTypeID As Integer, ByVal propertyID As Integer) As Boolean
        Dim sSQLUpdateCompProp As String = "Delete From ComponentDesignProperties Where ComponentTypeID = " & compTypeID & " and PropertyID = " & propertyID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateCompProp)
    End Function
    ''' <summary>
    ''' Removes the rows where this model owns accessories. Rows where the model is itself the
    ''' accessory are handled by DeleteAccessoryToModelLink.
    ''' </summary>
    Public Function DeleteAllAccessoryLinks(ByVal modelCodeID As Integer) As Boolean
        Dim sSQLUpdateAccessory As String = "Delete From ComponentAccessories where ModelCodeID = " & modelCodeID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateAccessory)
    End Function
    ''' <summary>
    ''' The model's dependent rows are cleared in order: symbol links, accessory links in both
    ''' directions, per-property linked-table rows, documents and CAD file links. The Components row
    ''' is deleted last. Only the final delete decides the return value, and strMsg is not set.
    ''' </summary>
    Public Function DeleteCompData(ByVal modelCodeID As Integer, ByRef strMsg As String) As Boolean
        ''Delete the Symbol link and Accessory link,All file link (if any) if it is linked to any Symbol and Accessories
        If isCompDataLinkedToSymbol(modelCodeID) Then
            DeleteModelCodeSymbolLink(modelCodeID)
        End If
        ' Passes the model ID as the accessory ID, which removes the links where this model is
        ' attached as an accessory to other models.
        If IsAcceessoryLinkedToAnyModel(modelCodeID) Then
            DeleteAccessoryToModelLink(modelCodeID)
        End If
        ' The properties to clean up come from the model's component type, not from the model
        ' itself. So every property of that type is visited, whether or not this model has a value
        ' for it.
        Dim nCompType As Integer = GetCompTypeIdByModelCodeID(modelCodeID)
        Dim oCompProp As DataTable = GetComponentModelProperties(nCompType)

        Dim s As String = String.Empty

        For nCount As Integer = 0 To oCompProp.Rows.Count - 1
            ' Column index 1 of the type's property table is used as the internal name and
            ' upper-cased before it is passed on.
            s = oCompProp.Rows(nCount).Item(1).ToString.ToUpper
            ' The four mandatory properties are skipped because they are columns of the Components
            ' row, which the final delete removes.
            If s.ToUpper <> "MODELCODE" And s.ToUpper <> "MANUFACTURER" And s.ToUpper <> "DESCRIPTION" And s.ToUpper <> "BASEMODEL" Then
                DeletePropertyLink(s, modelCodeID)
            End If
        Next

        DeleteAllAccessoryLinks(modelCodeID)
        DeleteAllDocsLink(modelCodeID) ''Re-Design Tasks
        ' The CAD file links are removed through a separate GeometryData instance, which is
        ' disposed right after use.
        Dim oGeom As New GeometryData()
        oGeom.DeleteAllCADFileLink(modelCodeID)  ''New task

        oGeom.Dispose()
        Return DeleteModelCodeByModelCodeID(modelCodeID)
    End Function

    Public Function DeleteAllDocsLink(ByVal modelCodeID As Integer) As Boolean
        Dim sSQLUpdateDoc As String = "Delete From ComponentDocuments Where ModelCodeID = " & modelCodeID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateDoc)
    End Function

    ''' <summary>
    ''' Works like the other DeleteCompData, except that the caller's property collection decides
    ''' which linked tables are cleared. It does not remove document or CAD file links.
    ''' </summary>
    Public Function DeleteCompData(ByVal modelCodeID As Integer, ByVal oCompData As HyDrawSystem.Properties, ByRef strMsg As String) As Boolean
        ''Delete the Symbol link and Accessory link,All file link (if any) if it is linked to any Symbol and Accessories
        If isCompDataLinkedToSymbol(modelCodeID) Then
            DeleteModelCodeSymbolLink(modelCodeID)
        End If
        If IsAcceessoryLinkedToAnyModel(modelCodeID) Then
            DeleteAccessoryToModelLink(modelCodeID)
        End If

        Dim s As String = String.Empty

        For nCount As Integer = 0 To oCompData.PropertyCount - 1
            s = oCompData.Item(nCount).InternalName.ToUpper.ToString
            If s.ToUpper <> "MODELCODE" And s.ToUpper <> "MANUFACTURER" And s.ToUpper <> "DESCRIPTION" And s.ToUpper <> "BASEMODEL" Then
                DeletePropertyLink(s, modelCodeID)
            End If
        Next

        DeleteAllAccessoryLinks(modelCodeID)
        Return DeleteModelCodeByModelCodeID(modelCodeID)
    End Function

    ''' <summary>
    ''' The untyped modelCodeID is concatenated straight into the SQL, so it must be a number.
    ''' </summary>
    Private Function DeleteModelCodeByModelCodeID(ByVal modelCodeID) As Boolean
        Dim sSQLUpdateCompProp As String = "Delete From Components where ModelCodeID = " & modelCodeID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateCompProp)
    End Function

    ''' <summary>
    ''' Looks up the property's attributes and, if a LinkedTableName is set, deletes every row for
    ''' the model from that table. With no attribute row or no linked table, no SQL runs and the
    ''' function returns its default value False.
    ''' </summary>
    Public Function DeletePropertyLink(ByVal InternalName, ByVal modelCodeID) As Boolean
        Dim sLinkedTableName As String = String.Empty
        Dim sLinkedfieldName As String = String.Empty
        Dim odt As DataTable = GetPropertyAttributes(InternalName)
        If Not odt Is Nothing Then
            If odt.Rows.Count > 0 Then
                sLinkedTableName = odt.Rows(0)("LinkedTableName").ToString
                sLinkedfieldName = odt.Rows(0)("InternalFieldName").ToString

                Dim sMasterListTable As String = odt.Rows(0)("TableName").ToString

                If Not String.IsNullOrEmpty(sLinkedTableName) Then
                    Dim sSQLUpdate As String = "Delete From " & sLinkedTableName & " Where modelCodeID = " & modelCodeID
                    Return TransactedCommandExicuteNonQuery(sSQLUpdate)
                Else
                End If
            Else
            End If
        Else
        End If
    End Function

    ''' <summary>
    ''' Does the same as DeletePropertyLink, but on attribute rows the caller has already selected,
    ''' which saves the lookup. The argument is assigned to a DataRow() variable, so it has to be a
    ''' DataRow array or Nothing.
    ''' </summary>
    Public Function DeletePropertyLinkNew(ByVal r, ByVal modelCodeID) As Boolean
        Dim sLinkedTableName As String = String.Empty
        Dim sLinkedfieldName As String = String.Empty
        Dim oRows() As DataRow = r
        If Not oRows Is Nothing Then
            If oRows.Length > 0 Then
                sLinkedTableName = oRows(0)("LinkedTableName").ToString
                sLinkedfieldName = oRows(0)("InternalFieldName").ToString

                Dim sMasterListTable As String = oRows(0)("TableName").ToString

                If Not String.IsNullOrEmpty(sLinkedTableName) Then
                    Dim sSQLUpdate As String = "Delete From " & sLinkedTableName & " Where modelCodeID = " & modelCodeID
                    Return TransactedCommandExicuteNonQuery(sSQLUpdate)
                Else
                End If
            Else
            End If
        Else
        End If
    End Function

    ''' <summary>
    ''' A component type can be deleted only when IsComponentTypeUsed reports that no model uses it.
    ''' Otherwise StrMsg receives the localized reason and nothing is deleted.
    ''' </summary>
    Public Function DeleteCompType(ByVal compId As Integer, ByRef StrMsg As String) As Boolean

        If IsComponentTypeUsed(compId) = False Then

            Dim oTrans As OleDbTransaction = Nothing
            Try
                ' If the transaction cannot be started, the method returns False without running
                ' any command.
                oTrans = oConn.BeginTransaction()
            Catch ex As Exception
                Return False
            End Try
            ' The ComponentProperties link rows are deleted before the ComponentTypes row in the
            ' same transaction. A failure in either step rolls back both, so the type is never
            ' left half removed.
            Dim sSql As String = "Delete From ComponentProperties where componentTypeID=" & compId
            If CommandExicuteNonQuery(sSql, oTrans) Then
                sSql = "Delete From ComponentTypes where componentTypeID=" & compId
                If CommandExicuteNonQuery(sSql, oTrans) Then
                    oTrans.Commit()
                    oTrans.Dispose()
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
            StrMsg = oResManager.GetString("ComponentTypeLinkedToAModelCannotBeDeleted") ' "Component Type  is linked to a model. So cannot be deleted."
            Return False
        End If
    End Function

    ''' <summary>
    ''' The display name is resolved to the internal name and the property ID before any change is
    ''' made. Every step below then runs in one transaction: delete the component-type links, delete
    ''' the Properties row, drop the property's value table, and drop its master list table if it
    ''' has one.
    ''' </summary>
    Public Function DeleteModelProperty(ByVal displayName As String, ByRef strMsg As String) As Boolean

        Dim InternalName As String = GetPropertyInternalName(displayName)
        Dim ID As Integer = GetPropertyID(displayName)

        Dim sTableName As String = String.Empty
        Dim sFieldName As String = String.Empty

        ' GetTableName returns the master list table name and fills sTableName (the value table
        ' that is dropped later) and sFieldName.
        Dim MasterListTbName As String = GetTableName(InternalName, sTableName, sFieldName)
        Dim odt As DataTable = GetLinkedComponentTypeIDsForModelProperty(ID)
        ' This is checked before the transaction starts. The master list table is dropped only for
        ' properties that have one.
        Dim bHasMasterList As Boolean = IsPRopertyHasMasterList(InternalName)
        Try
            Dim oTrans As OleDbTransaction = Nothing
            oTrans = oConn.BeginTransaction()

            ' The link delete runs only when some component type still uses the property. An empty
            ' link table goes straight to the Properties delete.
            If Not odt Is Nothing Then
                If odt.Rows.Count > 0 Then
                    Dim sSQLDeleteCompProp As String = "Delete From ComponentProperties Where PropertyID = " & ID
                    If CommandExicuteNonQuery(sSQLDeleteCompProp, oTrans) = False Then
                        oTrans.Rollback()
                        oTrans.Dispose()
                        Return False
                    End If
                End If
            End If

            Dim sSQLUpdate As String = "Delete From Properties Where PropertyID = " & ID
            If CommandExicuteNonQuery(sSQLUpdate, oTrans) Then
                ' The value table is dropped only after the Properties row has been deleted
                ' successfully. If the drop fails, the rollback also restores the Properties row
                ' and the links.
                Dim sSQLDropTable As String = "Drop Table " & sTableName
                If CommandExicuteNonQuery(sSQLDropTable, oTrans) Then
                    If bHasMasterList Then
                        Dim sSQLDropTableMasterList As String = "Drop Table " & MasterListTbName
                        If CommandExicuteNonQuery(sSQLDropTableMasterList, oTrans) Then
                            oTrans.Commit()
                            Return True
                        Else
                            oTrans.Rollback()
                            oTrans.Dispose()
                            Return False
                        End If
                    Else
                        oTrans.Commit()
                        Return True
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
        Catch ex As System.Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Design properties have no value tables to drop. The method only removes the
    ''' ComponentDesignProperties links and then the DesignProperties row, both in one transaction.
    ''' </summary>
    Public Function DeleteDesignProperty(ByVal displayName As String, ByRef strMsg As String) As Boolean

        Dim ID As Integer = GetDesignPropertyID(displayName)

        Dim odt As DataTable = GetLinkedComponentTypeIDsForDesignProperty(ID)
        Dim oTrans As OleDbTransaction = Nothing
        ' There is no Try block here, so an exception from BeginTransaction or the commands
        ' reaches the caller. DeleteModelProperty returns False in that case instead.
        oTrans = oConn.BeginTransaction()
        If Not odt Is Nothing Then
            If odt.Rows.Count > 0 Then
                Dim sSQLDeleteCompProp As String = "Delete From ComponentDesignProperties Where PropertyID = " & ID
                If CommandExicuteNonQuery(sSQLDeleteCompProp, oTrans) = False Then
                    oTrans.Rollback()
                    oTrans.Dispose()
                    Return False
                End If
            End If
        End If


        Dim sSQLUpdate As String = "Delete From DesignProperties Where PropertyID = " & ID
        If CommandExicuteNonQuery(sSQLUpdate, oTrans) Then

            oTrans.Commit()
            oTrans.Dispose()
            Return True

        Else
            oTrans.Rollback()
            oTrans.Dispose()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes the links between this property and every component type. The command's result is
    ''' discarded because this is a Sub.
    ''' </summary>
    Public Sub DeletePropertyLink(ByVal propId As Integer)
        Dim sSQLDeleteCompProp As String = "Delete From ComponentProperties Where PropertyID=" & propId
        TransactedCommandExicuteNonQuery(sSQLDeleteCompProp)
    End Sub
    ''' <summary>
    ''' Despite the parameter name, this removes the rows where the given model is attached as an
    ''' accessory, and leaves the rows where it owns accessories.
    ''' </summary>
    Public Function DeleteAccessoryToModelLink(ByVal AccessoryID As Integer) As Boolean
        Dim sSQLUpdateAccessory As String = "Delete From ComponentAccessories Where AccessoryModelCodeID = " & AccessoryID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateAccessory)
    End Function
    Public Function DeleteAccessoryLink(ByVal modelCodeID As Integer, ByVal AccessoryID As Integer) As Boolean
        Dim sSQLUpdateAccessory As String = "Delete From ComponentAccessories Where ModelCodeID = " & modelCodeID & " and AccessoryModelCodeID = " & AccessoryID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateAccessory)
    End Function
    ''' <summary>
    ''' Three overloads narrow the symbol-link delete: every link of one model, one model's link to
    ''' a named symbol in a library, or a named symbol's links to all models in a library.
    ''' </summary>
    Public Function DeleteModelCodeSymbolLink(ByVal modelCodeID As Integer) As Boolean
        Dim sSQLUpdateSymbol As String = "Delete From SymbolComponentLink Where ModelCodeID = " & modelCodeID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateSymbol)
    End Function
    Public Function DeleteModelCodeSymbolLink(ByVal modelCodeID As Integer, ByVal SymbolName As String, ByVal LibraryID As Integer) As Boolean
        Dim sSQLUpdateSymbol As String = "Delete From SymbolComponentLink Where ModelCodeID = " & modelCodeID & " and LibraryId = " & LibraryID & " and SymbolName =" & AddQuotes(SymbolName)
        Return TransactedCommandExicuteNonQuery(sSQLUpdateSymbol)
    End Function

    Public Function DeleteModelCodeSymbolLink(ByVal SymbolName As String, ByVal LibraryID As Integer) As Boolean
        Dim sSQLUpdateSymbol As String = "Delete From SymbolComponentLink Where  LibraryId = " & LibraryID & " and SymbolName =" & AddQuotes(SymbolName)
        Return TransactedCommandExicuteNonQuery(sSQLUpdateSymbol)
    End Function

    Public Function DeleteDocsLink(ByVal modelCodeID As Integer, ByVal DocsID As Integer) As Boolean
        Dim sSQLUpdateDocs As String = "Delete From ComponentDocuments Where ModelCodeID = " & modelCodeID & " and DocumentID = " & DocsID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateDocs)
    End Function


    ' check and delete unused sub folders and root folders
    Public Sub CleanRootFolders()

        ' Subfolders are processed before root folders, so each root folder's usage check runs
        ' after the unused subfolders have already been deleted.
        Dim dt As DataTable = GetDocumentSubFolders()
        If dt IsNot Nothing Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim nFolderId As Integer = CInt(dt.Rows(i)("SubFolderID"))
                If isDocumentSubFolderUsed(nFolderId) = False Then
                    DeleteDocsSubFolder(nFolderId)
                End If
            Next

        End If

        ' A root folder is deleted only when isDocumentRootFolderUsed returns False for its
        ' FolderID.
        Dim dtRoot As DataTable = GetDocumentRootFolders()

        If dtRoot IsNot Nothing Then
            For i As Integer = 0 To dtRoot.Rows.Count - 1
                Dim nFolderId As Integer = CInt(dtRoot.Rows(i)("FolderID"))
                If isDocumentRootFolderUsed(nFolderId) = False Then
                    DeleteDocsRootFolder(nFolderId)
                End If
            Next

        End If

    End Sub

    ''re-design tasks
    Public Function DeleteDocument(ByVal DocsID As Integer) As Boolean


        ' Removes only the Document row; any ComponentDocuments links to it are removed by
        ' DeleteDocsLink or DeleteAllDocsLink.
        Dim sSQLUpdateDocs As String = "Delete From Document Where DocumentID = " & DocsID
        Return TransactedCommandExicuteNonQuery(sSQLUpdateDocs)


    End Function


    ''' <summary>
    ''' Single quotes are doubled for the SQL literal, e.g. A'B becomes 'A''B'.
    ''' </summary>
    Public Function DeleteManufacturer(ByVal manufacturer As String) As Boolean
        Dim sSQLUpdateManuf As String = "Delete From Manufacturer Where Manufacturer ='" & manufacturer.Replace("'", "''") & "'"
        Return TransactedCommandExicuteNonQuery(sSQLUpdateManuf)
    End Function
    Public Function DeleteCavity(ByVal Name As String) As Boolean

        ''Check the Cavity Is linked to any model ?
        Dim sInternalName As String = String.Empty
        Dim sTableName As String = String.Empty
        ' GetTableName returns the master table and fills sInternalName, which is used as the
        ' table that references the master, and sTableName, which is used as the value column.
        Dim sMasterTableName As String = GetTableName("CavityName", sInternalName, sTableName)
        Dim nValueID As Integer = GetMasterPropertyID(sMasterTableName, sTableName, Name)
        ' The reference column is the master table name plus "ID"; for a master table named
        ' CavityName the filter is CavityNameID = the cavity's value ID.
        Dim sSql As String = "Select Count( *) From " & sInternalName & " Where " & sMasterTableName & "ID =" & nValueID
        Dim nCnt As Integer = GetIntegerValueUsingCommandExecuteScalar(sSql)
        ' A cavity that is still referenced is kept, and a modal message box is shown from inside
        ' this data method. Only an unreferenced name is deleted.
        If nCnt > 0 Then
            MsgBox(oResManager.GetString("CavityLinkedToAModelCannotBeDeleted"), MsgBoxStyle.OkOnly, oResManager.GetString("ManageCavities"))
            Return False
        Else

            sSql = "Delete From CavityName Where CavityName ='" & If(Name, "").Replace("'", "''") & "'"
            Return TransactedCommandExicuteNonQuery(sSql)
        End If

    End Function
    ''' <summary>
    ''' General form of the DeleteCavity check for any property with a master list. The value is
    ''' deleted only when the referencing table has no rows pointing at its ID.
    ''' </summary>
    Public Function DeletePropertyValueFromMaster(ByVal internalName As String, ByVal valueData As String) As Boolean
        Dim sInternalName As String = String.Empty
        Dim sTableName As String = String.Empty
        Dim sMasterTableName As String = GetTableName(internalName, sInternalName, sTableName)
        Dim nValueID As Integer = GetMasterPropertyID(sMasterTableName, sTableName, valueData)
        Dim sSql As String = "Select Count( *) From " & sInternalName & " Where " & sMasterTableName & "ID =" & nValueID
        Dim nCnt As Integer = GetIntegerValueUsingCommandExecuteScalar(sSql)
        If nCnt > 0 Then
            MsgBox(oResManager.GetString("ItemLinkedToAModelCannotBeDeleted"), MsgBoxStyle.OkOnly, oResManager.GetString("ManagePropertyList"))
            Return False
        Else

            ' The value is matched by its text in the value column rather than by ID, with single
            ' quotes doubled.
            sSql = "Delete From " & sMasterTableName & " Where " & sTableName & " = "
            sSql = sSql & "'" & valueData.Replace("'", "''") & "'"
            Return TransactedCommandExicuteNonQuery(sSql)
        End If
    End Function

    ''' <summary>
    ''' The type is found by its old name within the given application, and then renamed by ID.
    ''' </summary>
    Public Function UpdateComponentType(ByVal newcompType As String, ByVal oldcompType As String, ByVal ApplicationId As Integer) As Boolean
        Dim sSql As String
        Dim nCompTypeId As Integer
        nCompTypeId = GetCompTypeIDFromCompType(oldcompType, ApplicationId)
        Dim oTrans As OleDbTransaction = Nothing

        sSql = "Update ComponentTypes Set ComponentType='" & If(newcompType, "").Replace("'", "''") & "' Where ComponentTypeID = " & nCompTypeId

        Return TransactedCommandExicuteNonQuery(sSql)


    End Function

    ''' <summary>
    ''' Also updates the component code and the symbol flag; the boolean is written in the form
    ''' GetBooleanValue returns.
    ''' </summary>
    Public Function UpdateComponentType(ByVal newcompType As String, ByVal oldcompType As String, ByVal CompCode As String, ByVal hasSymbol As Boolean, ByVal ApplicationId As Integer) As Boolean
        Dim sSql As String
        Dim nCompTypeId As Integer
        nCompTypeId = GetCompTypeIDFromCompType(oldcompType, ApplicationId)
        Dim oTrans As OleDbTransaction = Nothing

        sSql = "Update ComponentTypes Set ComponentType='" & If(newcompType, "").Replace("'", "''") & "', ComponentCode = '" & If(CompCode, "").Replace("'", "''") & "', Hassymbol = " & GetBooleanValue(hasSymbol) & " Where ComponentTypeID = " & nCompTypeId

        Return TransactedCommandExicuteNonQuery(sSql)


    End Function


    ''' <summary>
    ''' The fullest overload also moves the type to another group and sets the IsSubSystems flag,
    ''' all in one UPDATE.
    ''' </summary>
    Public Function UpdateComponentType(ByVal newcompType As String, ByVal compGroupId As Integer, ByVal oldcompType As String, ByVal CompCode As String, ByVal hasSymbol As Boolean, ByVal ApplicationId As Integer, ByVal IsSubSystems As Boolean) As Boolean
        Dim sSql As String
        Dim nCompTypeId As Integer
        nCompTypeId = GetCompTypeIDFromCompType(oldcompType, ApplicationId)
        Dim oTrans As OleDbTransaction = Nothing

        sSql = "Update ComponentTypes Set ComponentType='" & If(newcompType, "").Replace("'", "''") & "', ComponentCode = '" & If(CompCode, "").Replace("'", "''") & "', Hassymbol = " & GetBooleanValue(hasSymbol) & ", ComponentTypeGroupID = " & compGroupId & ", IsSubSystems = " & GetBooleanValue(IsSubSystems) & " Where ComponentTypeID = " & nCompTypeId

        Return TransactedCommandExicuteNonQuery(sSql)


    End Function


End Class
