' Builds the text labels that show a connection polyline's property values in the drawing, and
' stores display settings on the polyline itself. SaveDisplayProperties writes a ResultBuffer into
' a "DisplayProperty" Xrecord in the polyline's extension dictionary.
' AddConnectionDisplayProperties and GetConnectionDisplayPropertyVal follow the same path: read
' the connection's properties with ReadConnectionModelProperties, resolve its connection type, ask
' the data interface which display properties apply, then format the matching value with prefix,
' unit, optional dual unit and suffix. The first places the result as drawing text and records its
' handle on the polyline, while the second only returns the string. Both share the class's
' acDocument, the lazily loaded ObjSettingsutility and ObjHyDrawUnits.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports HyDrawSystem
Imports HyDrawCAD_CommonFunction
Imports HyDrawCAD_DesignNote
Imports ObdeVex.PublicFunctions
Imports HyDrawCAD_JumpingReferance

Partial Public Class ConnectionProperties

    Sub SaveDisplayProperties(ByVal oEntity As Polyline, ByVal myResBuff As ResultBuffer)
        Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
        ' The application name is registered through the same transaction before any Xrecord data
        ' is written under it.
        RegisterApplication(acTrans, "DisplayProperty")
        Try
            ' A polyline with no extension dictionary gets one first, so the GetObject call below
            ' always has a dictionary to open; UpgradeOpen needs the entity to be already open, so
            ' the caller must pass an opened polyline.
            If oEntity.ExtensionDictionary.IsNull Then
                oEntity.UpgradeOpen()
                oEntity.CreateExtensionDictionary()
                oEntity.DowngradeOpen()
            End If
            Dim oExtDic As DBDictionary = DirectCast(acTrans.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
            Dim xRecord As Xrecord
            Dim xrecordId As ObjectId
            Try
                ' GetAt throws when the key is absent, so a first save falls into the Catch and
                ' creates the record; an existing record simply has its Data replaced.
                xrecordId = oExtDic.GetAt("DisplayProperty")
                xRecord = DirectCast(acTrans.GetObject(xrecordId, OpenMode.ForRead), Xrecord)
                xRecord.UpgradeOpen()
                xRecord.Data = myResBuff
                xRecord.DowngradeOpen()
            Catch ex As Exception
                ' Any failure in the lookup above, not only a missing key, lands here and writes a
                ' fresh Xrecord under the same key.
                xRecord = New Xrecord
                xRecord.Data = myResBuff

                oExtDic.UpgradeOpen()
                oExtDic.SetAt("DisplayProperty", xRecord)
                oExtDic.DowngradeOpen()
                ' The new record must be registered with the transaction, or it would not be kept
                ' when the transaction commits.
                acTrans.AddNewlyCreatedDBObject(xRecord, True)
            End Try

            acTrans.Commit()
        Catch ex As Exception
            ' Errors are swallowed after the abort, so the caller gets no sign that nothing was
            ' saved.
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' oValue is leading text that ends up in front of the formatted value, and the display text is
    ''' created only when the combined result is not blank.
    ''' </summary>
    Public Sub AddConnectionDisplayProperties(ByVal EntityObjID As ObjectId, ByVal PropInternalName As String, ByVal oDeltaDist As Double, Optional ByVal HyDrawData As HyDrawCAD_DataInterface.HyDrawGenData = Nothing, Optional ByVal sIsVisible As Boolean = False, Optional ByVal oValue As String = "", Optional ByVal AddonRight As Boolean = False, Optional ByVal oHyDrwDataIntrfc As Object = Nothing)
        Dim PropSuffix As String = String.Empty
        Dim PropPrefix As String = String.Empty
        Dim PropertyName As String
        Dim ownsDataIntrfc As Boolean = False
        Try

            ' The data interface is created here only when the caller passes none, and
            ' ownsDataIntrfc makes sure only that self-made instance is disposed in the Finally.
            If oHyDrwDataIntrfc Is Nothing Then
                oHyDrwDataIntrfc = New HyDrawCAD_DataInterface.ConnectionLineData
                ownsDataIntrfc = True
            End If
            ' The settings are loaded once and cached on the instance, so later calls reuse the
            ' same text size, drawing unit and dual-unit flag.
            If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(Me.acDocument)
            Dim oTextSize As Double = ObjSettingsutility.DisplayTextSize
            Dim EnumUnit As HyDrawSystem.Utilities.EnumUnitType = ObjSettingsutility.DrawingUnit
            If HyDrawData Is Nothing Then HyDrawData = New HyDrawCAD_DataInterface.HyDrawGenData

            Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim objConLine As Polyline = DirectCast(acTrans.GetObject(EntityObjID, OpenMode.ForRead), Polyline)
                Dim MyConnection As New HyDrawSystem.Connection()
                ' The connection's internal, model and design properties are filled from the
                ' polyline before any display row is matched against them.
                ReadConnectionModelProperties(acTrans, objConLine, MyConnection)
                Dim ConnectionType As String = MyConnection.InternalProperties.Item("ConnectionType").Value
                ' A blank ConnectionType falls back to ConnectorType; if that lookup also throws,
                ' the method leaves without drawing anything.
                If ConnectionType.Trim = "" Then
                    Try
                        ConnectionType = MyConnection.InternalProperties.Item("ConnectorType").Value
                    Catch ex As Exception
                        acTrans.Abort()
                        Exit Sub
                    End Try
                End If
                ConnectionType = GetConnectionTypeInternalName(ConnectionType)
                Dim PropDisplayName As String = String.Empty
                Dim oDisPropTable As DataTable = oHyDrwDataIntrfc.GetConnectionDisplayPropertiesPhysicalConnectionChanged(ConnectionType)
                ' Leaving here skips Commit, so the Finally disposes the uncommitted transaction
                ' and nothing is changed in the drawing.
                If oDisPropTable.Rows.Count = 0 Then Exit Sub
                Dim oDispPropDetails As DataTable = oHyDrwDataIntrfc.GetDisplayPropertyInfoWithPropDetails(oDisPropTable)
                Dim oOriginalText As String
                oOriginalText = oValue


                'if the internal name found on line but blank then search old display prop reading using that in drawing and add its.
                Dim phyLine As DataRow() = oDisPropTable.Select("InternalName='" & Replace(PropInternalName, "'", "''") & "'")
                ' The filter doubles single quotes so a name such as O'Ring stays a valid literal,
                ' 'O''Ring', in the Select expression.
                If phyLine.Length > 0 Then

                    ' DataTable.Select matches strings without regard to case by default, so this
                    ' exact comparison keeps only a row whose name matches case for case under the
                    ' default binary comparison.
                    If phyLine(0).Item("InternalName") = PropInternalName Then
                        For Each DispRow As DataRow In oDispPropDetails.Rows
                            ' Every detail row linked to the matched PropertyID is formatted and
                            ' appended in table order, so several detail rows give a concatenated
                            ' label.
                            If DispRow("DisplayPropID") = phyLine(0).Item("PropertyID") Then
                                Dim IsDesignProp As Boolean = DispRow("isDesignProperty")
                                Dim PropIndex As Integer = DispRow("PropIndex")
                                Dim sShowUnit As Boolean = DispRow("ShowUnit")

                                ' DBNull prefix or suffix columns become empty strings so the
                                ' concatenations below never see DBNull.
                                If Not IsDBNull(DispRow("Prefix")) Then PropPrefix = DispRow("Prefix") Else PropPrefix = String.Empty
                                If Not IsDBNull(DispRow("Suffix")) Then PropSuffix = DispRow("Suffix") Else PropSuffix = String.Empty

                                ' oValue is cleared per detail row because the caller's original
                                ' text already sits in oOriginalText.
                                oValue = String.Empty
                                PropDisplayName = String.Empty
                                Dim Propstrvalue As String = String.Empty
                                Dim UnitCategory As Integer
                                Dim Datatype As PropertySpec.EnumDataType
                                ' Model and design properties keep their name and unit category in
                                ' different columns, and the value is read from ModelData or
                                ' DesignData to match.
                                If Not IsDesignProp Then
                                    PropertyName = DispRow("InternalName")
                                    'model property only to find unit category
                                    UnitCategory = DispRow("UnitCategory")
                                    ' A property missing from the connection leaves Propstrvalue
                                    ' empty, so this detail row adds nothing to the label.
                                    If MyConnection.ModelData.PropertyExists(PropertyName) Then
                                        Propstrvalue = MyConnection.ModelData.Item(PropertyName).Value
                                        Datatype = MyConnection.ModelData.Item(PropertyName).Datatype
                                    End If
                                Else
                                    PropertyName = DispRow("DesignInternalName")
                                    UnitCategory = DispRow("DesignUnitCat")
                                    If MyConnection.DesignData.PropertyExists(PropertyName) Then
                                        Propstrvalue = MyConnection.DesignData.Item(PropertyName).Value
                                        Datatype = MyConnection.DesignData.Item(PropertyName).Datatype
                                    End If
                                End If
                                If Propstrvalue <> "" Then
                                    Dim sPropUnit As String = String.Empty
                                    Dim sDualPropUnit As String = String.Empty
                                    ' The True call gives the primary unit and the False call
                                    ' gives the dual unit for the same unit category and drawing
                                    ' unit.
                                    Dim PropUnit As String = PublicFunctions.GetUnitForInsertSymbol(UnitCategory, sPropUnit, True, EnumUnit, ObjHyDrawUnits)
                                    Dim PropDualUnit As String = PublicFunctions.GetUnitForInsertSymbol(UnitCategory, sDualPropUnit, False, EnumUnit, ObjHyDrawUnits)

                                    If PropertyName <> "" Then
                                        If Propstrvalue <> "" Then
                                            If PropPrefix <> "" Then
                                                ' oValue is empty at this point, so the label always
                                                ' starts with the prefix.
                                                oValue = PropPrefix & oValue
                                            End If
                                        End If

                                        ' The value is converted into a bracketed second unit only
                                        ' when dual units are switched on, the property is a
                                        ' Double, and a dual unit exists for its category. With
                                        ' value 150, units mm and in, ShowUnit set and
                                        ' GetConvertedValue returning 5.9, the text is "150 mm(5.9
                                        ' in)", or "150(5.9)" without ShowUnit.
                                        If ObjSettingsutility.DisplayDualUnit Then
                                            If Datatype = PropertySpec.EnumDataType.vDouble Then
                                                If PropDualUnit <> "" Then
                                                    Dim ConvertedVal As String = HyDrawData.GetConvertedValue(Propstrvalue, PropUnit, PropDualUnit)
                                                    If sShowUnit = True Then
                                                        oValue = oValue & Propstrvalue & " " & PropUnit & "(" & ConvertedVal & " " & PropDualUnit & ")"
                                                    Else
                                                        oValue = oValue & Propstrvalue & "(" & ConvertedVal & ")"
                                                    End If
                                                Else
                                                    If sShowUnit = True Then
                                                        oValue = oValue & Propstrvalue & " " & PropUnit
                                                    Else
                                                        oValue = oValue & Propstrvalue
                                                    End If
                                                End If
                                            ElseIf sShowUnit = True Then
                                                oValue = oValue & Propstrvalue & " " & PropUnit
                                            Else
                                                oValue = oValue & Propstrvalue
                                            End If
                                        Else
                                            If sShowUnit = True Then
                                                oValue = oValue & Propstrvalue & " " & PropUnit
                                            Else
                                                oValue = oValue & Propstrvalue
                                            End If

                                        End If

                                        If sShowUnit = True Then
                                            oValue = oValue & String.Empty & PropDisplayName
                                        End If
                                        ' The suffix is added after the units, so prefix "D=" and
                                        ' suffix " typ" give "D=150 mm typ".
                                        If PropSuffix <> "" Then
                                            oValue = oValue & PropSuffix
                                        End If
                                    End If
                                End If
                                ' Each formatted row is appended after the caller's text, so
                                ' caller text "A:" and row "150 mm" give "A:150 mm".
                                oOriginalText = oOriginalText + oValue
                            End If
                        Next
                    End If
                End If

                ' When nothing was built, the text of an earlier display label for this property
                ' is reused, so a property that no longer resolves keeps its shown value.
                If oOriginalText.Trim.Equals("") Then
                    oOriginalText = ReadPropValueFromOldDispText(objConLine, PropInternalName, acTrans)
                End If
                If oOriginalText.Trim <> "" Then
                    ' The new text's handle is stored on the polyline, which is how
                    ' ReadPropValueFromOldDispText finds the label again later.
                    Dim sTextHandle As String = AddConnDisplayText(acTrans, objConLine, PropInternalName, oOriginalText, oTextSize, sIsVisible)
                    AddDisplayTextHandle(objConLine, sTextHandle)
                End If

                acTrans.Commit()
            Catch ex As Exception
                ' A failure anywhere in building or placing the text rolls back the whole
                ' transaction, so no partial label or handle is left behind.
                acTrans.Abort()
            Finally
                acTrans.Dispose()
            End Try

        Catch ex As Exception

        Finally
            ' Only the interface created in this method is disposed; one passed in by the caller
            ' stays open for its further use.
            If ownsDataIntrfc AndAlso oHyDrwDataIntrfc IsNot Nothing Then
                oHyDrwDataIntrfc.Dispose()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns the text of the label already linked to this property through its stored handle, or
    ''' an empty string when there is no handle or the handle cannot be opened as DBText.
    ''' </summary>
    Private Function ReadPropValueFromOldDispText(ByVal conLine As Polyline, ByVal InternalName As String, ByVal acTrans As Transaction) As String
        Try
            Dim oTextHandle As String = GetDisplayTextHandle(conLine, InternalName)
            If oTextHandle <> "" Then
                Dim dbText As DBText = DirectCast(acTrans.GetObject(GetObjectIDFromHandle(oTextHandle), OpenMode.ForRead), DBText)
                Return dbText.TextString
            End If

        Catch ex As Exception

        End Try
        Return ""

    End Function
    ''' <summary>
    ''' Public wrapper that exposes AddDisplayTextHandle to other code, for linking a text handle to
    ''' a connection line.
    ''' </summary>
    Sub AddDisplayTextHandleinConLine(ByVal oLine As Polyline, ByVal TextHandle As String)
        AddDisplayTextHandle(oLine, TextHandle)
    End Sub

    ''' <summary>
    ''' Formats the property's display string in the same way as AddConnectionDisplayProperties but
    ''' adds nothing to the drawing; it starts from an empty string, has no fallback to an older
    ''' label, and returns "" on any failure.
    ''' </summary>
    Public Function GetConnectionDisplayPropertyVal(ByVal EntityObjID As ObjectId, ByVal PropInternalName As String, Optional ByVal oHyDrwDataIntrfc As Object = Nothing) As String
        Dim ReturnValue As String = String.Empty
        Dim PropertyVal As String = String.Empty
        Dim PropSuffix As String = String.Empty
        Dim PropPrefix As String = String.Empty
        ' Declared without a type, so the GetConvertedValue and Dispose calls on it are late
        ' bound.
        Dim Obj_HyDrawGenData = Nothing
        Dim ownsDataIntrfc As Boolean = False
        Try
            Dim PropertyName As String = String.Empty
            Dim SourcePropValue As String = String.Empty

            If oHyDrwDataIntrfc Is Nothing Then
                oHyDrwDataIntrfc = New HyDrawCAD_DataInterface.ConnectionLineData
                ownsDataIntrfc = True
            End If
            If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(Me.acDocument)
            Dim oTextSize As Double = ObjSettingsutility.DisplayTextSize
            Dim EnumUnit As HyDrawSystem.Utilities.EnumUnitType = ObjSettingsutility.DrawingUnit

            ' Unlike AddConnectionDisplayProperties, a new HyDrawGenData is always created here
            ' and disposed in the Finally.
            Obj_HyDrawGenData = New HyDrawCAD_DataInterface.HyDrawGenData

            Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim objConLine As Polyline = DirectCast(acTrans.GetObject(EntityObjID, OpenMode.ForRead), Polyline)
                Dim MyConnection As New HyDrawSystem.Connection()
                ReadConnectionModelProperties(acTrans, objConLine, MyConnection)
                Dim ConnectionType As String = MyConnection.InternalProperties.Item("ConnectionType").Value
                If ConnectionType.Trim = "" Then
                    Try
                        ConnectionType = MyConnection.InternalProperties.Item("ConnectorType").Value
                    Catch ex As Exception
                        acTrans.Abort()
                        Return ""
                    End Try
                End If
                ConnectionType = GetConnectionTypeInternalName(ConnectionType)
                Dim PropDisplayName As String = String.Empty
                Dim oDisPropTable As DataTable = oHyDrwDataIntrfc.GetConnectionDisplayPropertiesPhysicalConnectionChanged(ConnectionType)
                ' With no display rows configured for the connection type, the read-only
                ' transaction is committed and an empty string is returned.
                If oDisPropTable.Rows.Count = 0 Then
                    acTrans.Commit()
                    Return ""
                End If
                Dim oDispPropDetails As DataTable = oHyDrwDataIntrfc.GetDisplayPropertyInfoWithPropDetails(oDisPropTable)
                PropertyVal = ReturnValue
                ' The same quote-doubled filter as in AddConnectionDisplayProperties selects the
                ' display row for the property name.
                Dim phyLine As DataRow() = oDisPropTable.Select("InternalName='" & Replace(PropInternalName, "'", "''") & "'")
                If phyLine.Length > 0 Then
                    ' Keeps only a row whose name matches exactly, case included, after the
                    ' Select, which ignores case by default.
                    If phyLine(0).Item("InternalName") = PropInternalName Then
                        For Each DispRow As DataRow In oDispPropDetails.Rows
                            If DispRow("DisplayPropID") = phyLine(0).Item("PropertyID") Then
                                Dim IsDesignProp As Boolean = DispRow("isDesignProperty")
                                Dim PropIndex As Integer = DispRow("PropIndex")
                                Dim sShowUnit As Boolean = DispRow("ShowUnit")

                                If Not IsDBNull(DispRow("Prefix")) Then PropPrefix = DispRow("Prefix") Else PropPrefix = String.Empty
                                If Not IsDBNull(DispRow("Suffix")) Then PropSuffix = DispRow("Suffix") Else PropSuffix = String.Empty

                                ' ReturnValue is cleared for each matching detail row, and
                                ' PropertyVal collects the rows in table order.
                                ReturnValue = String.Empty
                                PropDisplayName = String.Empty
                                Dim Propstrvalue As String = String.Empty
                                Dim UnitCategory As Integer
                                Dim Datatype As PropertySpec.EnumDataType
                                If Not IsDesignProp Then
                                    PropertyName = DispRow("InternalName")
                                    'model property only to find unit category
                                    UnitCategory = DispRow("UnitCategory")
                                    If MyConnection.ModelData.PropertyExists(PropertyName) Then
                                        Propstrvalue = MyConnection.ModelData.Item(PropertyName).Value
                                        Datatype = MyConnection.ModelData.Item(PropertyName).Datatype
                                    End If
                                Else
                                    PropertyName = DispRow("DesignInternalName")
                                    UnitCategory = DispRow("DesignUnitCat")
                                    If MyConnection.DesignData.PropertyExists(PropertyName) Then
                                        Propstrvalue = MyConnection.DesignData.Item(PropertyName).Value
                                        Datatype = MyConnection.DesignData.Item(PropertyName).Datatype
                                    End If
                                End If
                                ' Rows whose property is missing or blank on the connection add
                                ' nothing, so the result can be empty even when display rows
                                ' exist.
                                If Propstrvalue <> "" Then
                                    Dim sPropUnit As String = String.Empty
                                    Dim sDualPropUnit As String = String.Empty
                                    Dim PropUnit As String = PublicFunctions.GetUnitForInsertSymbol(UnitCategory, sPropUnit, True, EnumUnit, ObjHyDrawUnits)
                                    Dim PropDualUnit As String = PublicFunctions.GetUnitForInsertSymbol(UnitCategory, sDualPropUnit, False, EnumUnit, ObjHyDrawUnits)

                                    If PropertyName <> "" Then
                                        If Propstrvalue <> "" Then
                                            If PropPrefix <> "" Then
                                                ReturnValue = PropPrefix & ReturnValue
                                            End If
                                        End If

                                        ' Same formatting as in AddConnectionDisplayProperties:
                                        ' value 150, units mm and in, ShowUnit set and a converted
                                        ' 5.9 give "150 mm(5.9 in)".
                                        If ObjSettingsutility.DisplayDualUnit Then
                                            If Datatype = PropertySpec.EnumDataType.vDouble Then
                                                If PropDualUnit <> "" Then
                                                    Dim ConvertedVal As String = Obj_HyDrawGenData.GetConvertedValue(Propstrvalue, PropUnit, PropDualUnit)
                                                    If sShowUnit = True Then
                                                        ReturnValue = ReturnValue & Propstrvalue & " " & PropUnit & "(" & ConvertedVal & " " & PropDualUnit & ")"
                                                    Else
                                                        ReturnValue = ReturnValue & Propstrvalue & "(" & ConvertedVal & ")"
                                                    End If
                                                Else
                                                    If sShowUnit = True Then
                                                        ReturnValue = ReturnValue & Propstrvalue & " " & PropUnit
                                                    Else
                                                        ReturnValue = ReturnValue & Propstrvalue
                                                    End If
                                                End If
                                            ElseIf sShowUnit = True Then
                                                ReturnValue = ReturnValue & Propstrvalue & " " & PropUnit
                                            Else
                                                ReturnValue = ReturnValue & Propstrvalue
                                            End If
                                        Else
                                            If sShowUnit = True Then
                                                ReturnValue = ReturnValue & Propstrvalue & " " & PropUnit
                                            Else
                                                ReturnValue = ReturnValue & Propstrvalue
                                            End If

                                        End If

                                        If sShowUnit = True Then
                                            ReturnValue = ReturnValue & String.Empty & PropDisplayName
                                        End If
                                        ' The suffix is appended after any units, for example
                                        ' "D=150 mm" plus " typ".
                                        If PropSuffix <> "" Then
                                            ReturnValue = ReturnValue & PropSuffix
                                        End If
                                    End If
                                End If
                                PropertyVal = PropertyVal + ReturnValue
                            End If
                        Next
                    End If
                End If

                ' The transaction only reads objects, and committing it ends it without changing
                ' the drawing.
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            Finally
                acTrans.Dispose()
            End Try
        Catch ex As Exception
        Finally
            ' Only an interface created here is disposed, and the GenData object is released in
            ' every path, including early returns.
            If ownsDataIntrfc AndAlso oHyDrwDataIntrfc IsNot Nothing Then
                oHyDrwDataIntrfc.Dispose()
            End If
            If Not Obj_HyDrawGenData Is Nothing Then
                Obj_HyDrawGenData.Dispose()
                Obj_HyDrawGenData = Nothing
            End If
        End Try
        ' When an exception is swallowed, this returns whatever was collected before the failure,
        ' which is usually an empty string.
        Return PropertyVal
    End Function


End Class
