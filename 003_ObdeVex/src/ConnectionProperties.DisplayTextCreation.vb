' Creates, extends and refreshes the MText labels that show a connection polyline's property
' values in model space. The add methods find the label through a handle stored on the polyline.
' They append a new value to that label, or build a new label, and when the settings ask for it
' and the polyline is long enough, they clone it to the far side and link the two copies through
' xdata. The update methods read an XML layout from the polyline's DisplayProperty Xrecord and
' build each label's text from the connection's model or design data. They then push that text to
' the label or to the polyline's display xdata. Settings are loaded on first use into
' ObjSettingsutility and shared by the later calls.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports System.Windows.Forms
Imports HyDrawCAD_ObjectsManager

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports HyDrawSystem

Partial Public Class ConnectionProperties

#Region " Display Property "


#Region "Add Width Height Display Text "


    ''' <summary>
    ''' Deep-clones the entity into its own owner and returns the new ObjectId, which it looks up in
    ''' the IdMapping by the source id. For the labels made here the owner is model space. The clone
    ''' keeps the source's properties, so callers only move it and adjust its background.
    ''' </summary>
    Private Function CopyConnDisplayText(ByVal oEntity As Entity, ByVal acTrans As Transaction) As ObjectId


        Dim objCloneIds As New ObjectIdCollection
        objCloneIds.Add(oEntity.ObjectId)
        Dim oIDMapping As IdMapping = New IdMapping
        ' Passing False for deferred translation makes the references translate now, so the
        ' mapping already holds the final id.
        acDocument.Database.DeepCloneObjects(objCloneIds, oEntity.OwnerId, oIDMapping, False)
        Return oIDMapping.Item(oEntity.ObjectId).Value

    End Function

    ''' <summary>
    ''' Adds oValue to the connection's label and returns the label's handle as a decimal string, or
    ''' an empty string if anything throws. When the polyline already points to a live MText, the
    ''' value is appended there. Otherwise a new label is made, positioned, linked to the polyline
    ''' through xdata and, if allowed, mirrored on the far side. Example: contents 300x200 and
    ''' oValue PN10 give 300x200-PN10.
    ''' </summary>
    Public Function AddConnDisplayText(ByVal acTrans As Transaction, ByVal Conline As Polyline, ByVal InternalName As String, ByVal oValue As String, ByVal size As Double, ByVal Isvisible As Boolean) As String
        Try

            ' Settings are loaded lazily and cached in the field, so later calls reuse them.
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
            Dim MinConLengthDualDispText As Double = ObjSettingsutility.MinConLengthDualDispText
            Dim DisplayTextBothSide As Boolean = ObjSettingsutility.DisplayTextBothSide

            Dim ConDisplayTextHandle As String = PublicFunctions.GetDisplayTextHandle(Conline)
            Dim ObjectId As ObjectId = PublicFunctions.GetObjectIDFromHandle(ConDisplayTextHandle)
            ' The linked label is reused only if the handle resolves to a live entity whose DXF
            ' class is MTEXT. A null, erased or other-type object falls through to creating a new
            ' label.
            If Not ObjectId.IsNull AndAlso Not ObjectId.IsErased AndAlso ObjectId.ObjectClass.DxfName.ToLowerInvariant = "mtext" Then
                Dim oMtext As MText = CType(acTrans.GetObject(
                      ObjectId, OpenMode.ForWrite), MText)
                ' A hidden call leaves the contents and visibility as they are, but still updates
                ' the linked copy and the xdata below.
                If Isvisible = True Then
                    If oValue <> "" Then

                        ' The first value is written as is and later ones are joined with a
                        ' hyphen, so the order of calls sets the order of the parts.
                        If oMtext.Contents = "" Then
                            oMtext.Contents = oValue
                        Else
                            oMtext.Contents = oMtext.Contents + "-" + oValue
                        End If
                    End If
                    oMtext.Visible = True
                End If

                ' Keeps the far-side copy, if any, in step with the edited text.
                UpdateOtherDisplayText(oMtext, Conline)

                PublicFunctions.UpdateValueXDataInDisplayText(oMtext, InternalName, oValue, acTrans, Isvisible)
                ' Write access is released before returning; the transaction belongs to the
                ' caller, who commits it.
                oMtext.DowngradeOpen()
                Return oMtext.Handle.Value.ToString
            End If
            ' Model space is opened for write so the new label can be appended to it.
            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId,
                                         OpenMode.ForWrite)

            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                            OpenMode.ForWrite)
            ' Create the display text object
            Dim acMText As New MText
            ' Starts from the database defaults, then overrides style, height and layout.
            acMText.SetDatabaseDefaults()

            acMText.TextStyleId = GetTextStyleID(acTrans)

            acMText.TextHeight = size
            acMText.Contents = oValue
            acMText.Rotation = 0
            ' A background mask with a 1.1 border scale covers whatever lies behind the label.
            acMText.UseBackgroundColor = True
            acMText.BackgroundFill = True
            acMText.BackgroundScaleFactor = 1.1
            ' With no value, MText gets a single space and the background is switched off further
            ' down, so a label entity exists even when empty.
            If acMText.Contents = String.Empty Then
                acMText.Contents = " "
                acMText.Visible = False
            End If


            ' Contents and height are set before the position is asked for, since GetTextPosition
            ' receives the text object; the clone below is placed with True instead of False.
            acMText.Location = GetTextPosition(Conline, acMText, False)
            ' Final visibility comes from Isvisible, after the empty-content case above has set
            ' it.
            acMText.Visible = Isvisible
            ' Add the new object to the block table record and the transaction
            acMText.LayerId = PublicFunctions.GetLayerID(acDocument, acTrans, "ISO_TEX_DES")

            If oValue = String.Empty Then
                acMText.UseBackgroundColor = False
                acMText.BackgroundFill = False
            End If
            ' Link xdata is attached before the clone is made, so the copy is cloned from an
            ' entity that already carries it.
            PublicFunctions.AddXdataToDisplayText(acDocument, acTrans, acMText, Conline)

            ' The label is appended and registered with the transaction before cloning, because
            ' DeepCloneObjects works on objects already in the database.
            acBlkTblRec.AppendEntity(acMText)
            acTrans.AddNewlyCreatedDBObject(
                acMText, True)

            ' Mirroring needs the setting on and the polyline at least MinConLengthDualDispText
            ' long. With a minimum of 500, a 499-unit line gets one label and a 500-unit line gets
            ' two.
            If DisplayTextBothSide = True Then
                If Conline.Length >= MinConLengthDualDispText Then

                    Dim objTextobj As ObjectId = CopyConnDisplayText(acMText, acTrans)
                    Dim oTextobj As MText = acTrans.GetObject(objTextobj, OpenMode.ForWrite)
                    oTextobj.Location = GetTextPosition(Conline, oTextobj, True)
                    ' The background is set again here from the value, so the mask on both sides
                    ' follows whether there is text.
                    If oValue = String.Empty Then
                        oTextobj.UseBackgroundColor = False
                        oTextobj.BackgroundFill = False
                    Else
                        oTextobj.UseBackgroundColor = True
                        oTextobj.BackgroundFill = True
                    End If

                    ' These two calls link the labels in both directions: the copy records the
                    ' original's handle, and the original records the copy's.
                    PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, oTextobj, acMText.Handle.Value.ToString)

                    PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, acMText, oTextobj.Handle.Value.ToString)

                End If
            End If
            ' Visibility xdata is written only on the original label, with its real height and
            ' final visibility.
            PublicFunctions.AddVisibilityXdataToDisplayText(acDocument, acTrans, acMText, InternalName, oValue, acMText.TextHeight, acMText.Visible, ObjSettingsutility)

            acBlkTblRec.DowngradeOpen()
            acBlkTbl.DowngradeOpen()

            Return acMText.Handle.Value.ToString
        Catch ex As System.Exception

        End Try
        ' Reached only after a caught exception. Callers get an empty handle, and any partial
        ' changes stay in their transaction.
        Return String.Empty

    End Function

    ''' <summary>
    ''' Writes one direction of the link, giving textObj the handle of OtherTxtObj. Call it twice
    ''' with the arguments swapped for the two-way link the add methods build.
    ''' </summary>
    Public Sub AddOtherSideXData(ByVal acDocument As Document, ByVal acTrans As Transaction, ByVal textObj As MText, ByVal OtherTxtObj As MText)
        PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, textObj, OtherTxtObj.Handle.Value.ToString)
    End Sub

    ''' <summary>
    ''' Uses the configured DisplayTextSize as the height and delegates to the sized overload. It
    ''' then stores the returned handle on the polyline so the next call finds and extends the same
    ''' label. It returns an empty string if anything throws.
    ''' </summary>
    Public Function AddOtherDisplayText(ByVal acTrans As Transaction, ByVal Conline As Polyline, ByVal PropSpec As PropertySpec) As String
        Try
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
            Dim size As Double = ObjSettingsutility.DisplayTextSize
            Dim Result As String = AddOtherDisplayText(acTrans, Conline, PropSpec, size)
            ' The polyline is fetched again through the transaction before the handle is written
            ' to it.
            Dim curLine As Polyline = acTrans.GetObject(Conline.ObjectId, OpenMode.ForRead)

            PublicFunctions.AddDisplayTextHandle(curLine, Result)
            curLine.Dispose()
            Return Result
        Catch
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Adds one property's value and its unit to the connection's label, or creates the label, and
    ''' returns the label's handle. ITEMID is treated specially: it goes in front of existing text
    ''' and takes its height from a different xdata reader.
    ''' </summary>
    Public Function AddOtherDisplayText(ByVal acTrans As Transaction, ByVal Conline As Polyline, ByVal PropSpec As PropertySpec, ByVal size As Double) As String
        Try
            If ObjSettingsutility Is Nothing Then
                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
            End If
            Dim MinConLengthDualDispText As Double = ObjSettingsutility.MinConLengthDualDispText
            Dim DisplayTextBothSide As Boolean = ObjSettingsutility.DisplayTextBothSide
            Dim ConDisplayTextHandle As String = PublicFunctions.GetDisplayTextHandle(Conline)
            Dim ObjectId As ObjectId = PublicFunctions.GetObjectIDFromHandle(ConDisplayTextHandle)
            ' Zero means no stored height, and then the value goes in without a height override.
            Dim textHe As Double = 0


            ' Any live id is taken as the label here; no DXF class check is made before the cast.
            If ObjectId.IsNull = False And ObjectId.IsErased = False Then
                Dim oMtext As MText = CType(acTrans.GetObject(
                     ObjectId, OpenMode.ForWrite), MText)
                ' Value and unit are joined with a space and trimmed, so a missing unit leaves no
                ' trailing space. For example, ' 300 ' with mm gives '300 mm', and with no unit
                ' gives '300'.
                Dim oValue As String = (PropSpec.Value.Trim + " " + GetUnitsString(PropSpec.Name)).Trim

                If PropSpec.InternalName.ToUpperInvariant.Equals("ITEMID") Then
                    textHe = PublicFunctions.ReadHeightXDataFromDisplayText(oMtext, Conline, ObjSettingsutility, PropSpec.InternalName)
                Else
                    textHe = PublicFunctions.ReadHeightXDataOfPropertiesFromDisplayText(oMtext)
                End If
                If textHe <> 0 Then
                    If oValue <> "" Then
                        ' Wraps the value in an MText inline height override relative to the
                        ' label's base height. With textHe 3.5 and size 2.5 the result is
                        ' {\H1.4x;300 mm}. Invariant culture keeps the decimal point a dot in any
                        ' locale.
                        oValue = "{" + "\H" & (textHe / size).ToString(System.Globalization.CultureInfo.InvariantCulture) & "x;" & oValue & "}"
                    End If
                End If

                If oValue <> "" Then
                    If oMtext.Contents = "" Then
                        oMtext.Contents = oValue
                    Else
                        ' ITEMID goes first, so contents 300 mm with item P-1 become P-1-300 mm;
                        ' other properties go at the end.
                        If PropSpec.InternalName.ToUpperInvariant.Equals("ITEMID") Then
                            oMtext.Contents = oMtext.Contents.Insert(0, oValue + "-")
                        Else
                            oMtext.Contents = oMtext.Contents + "-" + oValue
                        End If
                    End If
                    ' Only a non-empty value makes the label visible; an empty one leaves
                    ' visibility as it was.
                    oMtext.Visible = True
                End If

                UpdateOtherDisplayText(oMtext, Conline)

                ' Visibility xdata records the value, which may be height-wrapped, and the stored
                ' height rather than the base size.
                PublicFunctions.AddVisibilityXdataToDisplayText(acDocument, acTrans, oMtext, PropSpec.InternalName, oValue, textHe, oMtext.Visible, ObjSettingsutility)

                oMtext.DowngradeOpen()
                Return oMtext.Handle.Value.ToString
            End If

            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId,
                                         OpenMode.ForWrite)

            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                            OpenMode.ForWrite)
            ' Create the display text object
            Dim acMText As New MText
            acMText.SetDatabaseDefaults()
            acMText.TextStyleId = GetTextStyleID(acTrans)
            acMText.TextHeight = size
            ' Contents follow the same value-plus-unit rule as the reuse path, but a new label
            ' gets no height override.
            acMText.Contents = (PropSpec.Value.Trim + " " + GetUnitsString(PropSpec.Name)).Trim
            acMText.Rotation = 0
            acMText.UseBackgroundColor = True
            acMText.BackgroundFill = True
            acMText.BackgroundScaleFactor = 1.1
            If acMText.Contents = String.Empty Then
                acMText.Contents = " "
                acMText.Visible = False
            End If
            acMText.Location = GetTextPosition(Conline, acMText, False)
            ' Visibility follows PropSpec.Visible and replaces the hidden state set above for an
            ' empty value.
            acMText.Visible = PropSpec.Visible
            acMText.LayerId = PublicFunctions.GetLayerID(acDocument, acTrans, "ISO_TEX_DES")
            ' Add the new object to the block table record and the transaction
            If acMText.Contents.Equals(" ") Then
                acMText.UseBackgroundColor = False
                acMText.BackgroundFill = False

            End If
            PublicFunctions.AddXdataToDisplayText(acDocument, acTrans, acMText, Conline)

            acBlkTblRec.AppendEntity(acMText)
            acTrans.AddNewlyCreatedDBObject(acMText, True)
            If DisplayTextBothSide = True Then
                If Conline.Length >= MinConLengthDualDispText Then
                    Dim objTextobj As ObjectId = CopyConnDisplayText(acMText, acTrans)
                    Dim oTextobj As MText = acTrans.GetObject(objTextobj, OpenMode.ForWrite)
                    oTextobj.Location = GetTextPosition(Conline, oTextobj, True)
                    ' Only the placeholder case changes the clone's background; otherwise the
                    ' clone keeps the mask copied from the source.
                    If acMText.Contents.Equals(" ") Then
                        oTextobj.UseBackgroundColor = False
                        oTextobj.BackgroundFill = False
                    End If
                    PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, oTextobj, acMText.Handle.Value.ToString)

                    PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, acMText, oTextobj.Handle.Value.ToString)

                End If
            End If
            ' Records the new label's contents, base height and visibility; the clone gets no
            ' visibility xdata.
            PublicFunctions.AddVisibilityXdataToDisplayText(acDocument, acTrans, acMText, PropSpec.InternalName, acMText.Contents, acMText.TextHeight, acMText.Visible, ObjSettingsutility)

            acBlkTblRec.DowngradeOpen()
            acBlkTbl.DowngradeOpen()

            Return acMText.Handle.Value.ToString
        Catch ex As System.Exception

        End Try
        ' Returned only after a caught exception.
        Return String.Empty

    End Function


#End Region
    
    ''' <summary>
    ''' Update All Display PropertyValue
    ''' </summary>
    Public Sub UpdateAllDisplayPropertyValue(ByVal oConnectionData As HyDrawSystem.Connection, ByVal SymbolId As ObjectId)
        ' Rebuilds every label text that the polyline's DisplayProperty Xrecord describes, using
        ' the connection's current data. Each text goes to UpdateDisplayText, and all of it runs
        ' in one transaction committed at the end.
        Dim oDisplayPropertie As New DisplayProperties
        Dim oResultBuffer As ResultBuffer = Nothing
        Dim AllDisplayPropertyStr As String = String.Empty
        ' ProtectedAutoWrite locks the document so the transaction can write to the database. The
        ' lock is released when the Using block ends.
        Using acDocument.LockDocument(Autodesk.AutoCAD.ApplicationServices.DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim acPolyline As Polyline = acTrans.GetObject(SymbolId, OpenMode.ForWrite)

                ' Without an extension dictionary there is no layout, so nothing is updated and an
                ' empty transaction is committed.
                If acPolyline.ExtensionDictionary.IsNull Then
                    oResultBuffer = Nothing
                Else
                    Dim oDictionary As DBDictionary = TryCast(acTrans.GetObject(acPolyline.ExtensionDictionary,
                                                                        OpenMode.ForRead), DBDictionary)

                    Dim oRecordId As ObjectId
                    ' GetAt throws when the DisplayProperty entry is missing; the exception is
                    ' caught and treated as having no layout.
                    Try
                        oRecordId = oDictionary.GetAt("DisplayProperty")
                        Dim oRecord As Xrecord = acTrans.GetObject(oRecordId, OpenMode.ForRead)
                        oResultBuffer = oRecord.Data
                    Catch
                        oResultBuffer = Nothing
                    End Try

                    Dim SymbolValue As String = String.Empty
                    ' An empty result skips all the XML work.
                    AllDisplayPropertyStr = PublicFunctions.GetStrFromBuffer(oResultBuffer)
                    If AllDisplayPropertyStr <> String.Empty Then
                        Dim xdoc As New Xml.XmlDocument
                        ' Setting no resolver stops external entities and DTDs named in the stored
                        ' XML from being fetched.
                        xdoc.XmlResolver = Nothing
                        Try
                            ' A parse error is swallowed, and the child count check below then
                            ' decides whether anything is traversed.
                            xdoc.LoadXml(AllDisplayPropertyStr)
                        Catch ex As System.Exception

                        End Try

                        If xdoc.ChildNodes.Count > 0 Then
                            Dim oProperNode As Xml.XmlNode = Nothing


                            ' In the layout, the first node's children are label entries with
                            ' InternalName and DisplayName attributes. Each entry's children are
                            ' the properties that make up that label.
                            For RootNodeCount As Integer = 0 To xdoc.ChildNodes.Item(0).ChildNodes.Count - 1
                                Dim DispInterName As String = xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).Attributes("InternalName").Value
                                Dim DisplayPropName As String = xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).Attributes("DisplayName").Value


                                ' Text is rebuilt only when the entry's first attribute has child
                                ' nodes. SymbolValue is reset here so each rebuilt entry starts
                                ' from empty.
                                If xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).Attributes.Item(0).HasChildNodes = True Then
                                    SymbolValue = String.Empty
                                    For othchildrenCount As Integer = 0 To xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).ChildNodes.Count - 1
                                        oProperNode = xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).ChildNodes.Item(othchildrenCount)
                                        Dim PropertyName As String = oProperNode.Attributes("InternalName").Value
                                        Dim Propertyvalue As String = String.Empty
                                        Dim oPropertySpecDefault As PropertySpec.EnumDataType
                                        ' The IsDesignProperty text is compared with False through
                                        ' implicit conversion, so it must parse as a Boolean;
                                        ' anything else throws and aborts the whole update. False
                                        ' reads ModelData and True reads DesignData.
                                        If oProperNode.Attributes("IsDesignProperty").Value = False Then
                                            ' A property that does not exist leaves Propertyvalue
                                            ' empty, and the property is skipped.
                                            If oConnectionData.ModelData.PropertyExists(PropertyName) Then

                                                Propertyvalue = oConnectionData.ModelData.Item(PropertyName).Value

                                                oPropertySpecDefault = oConnectionData.ModelData.Item(PropertyName).Datatype
                                            End If
                                        Else
                                            If oConnectionData.DesignData.PropertyExists(PropertyName) Then
                                                Propertyvalue = oConnectionData.DesignData.Item(PropertyName).Value

                                                oPropertySpecDefault = oConnectionData.DesignData.Item(PropertyName).Datatype
                                            End If
                                        End If

                                        ' Each non-empty property adds its Prefix, value and
                                        ' Suffix, with no separator between properties. For
                                        ' example, prefix DN, value 300 and suffix mm, followed by
                                        ' prefix x and value 200, give DN300mmx200.
                                        If Propertyvalue <> "" Then

                                            Dim oPrefix As String = oProperNode.Attributes("Prefix").Value
                                            SymbolValue += oPrefix
                                            ' ShowUnit is also converted implicitly from the
                                            ' attribute text to a Boolean.
                                            Dim IsShowUnit As Boolean = oProperNode.Attributes("ShowUnit").Value
                                            Dim primaryUnit As String = String.Empty
                                            Dim alternateUnit As String = String.Empty
                                            primaryUnit = oProperNode.Attributes("PrimaryUnit").Value
                                            alternateUnit = oProperNode.Attributes("AlternateUnit").Value
                                            Dim ConvertedDualValue As String = ""
                                            ' DisplayDualUnit formats dual-unit values using both
                                            ' units and their internal names. If it returns an
                                            ' empty string, only the prefix and suffix are added.
                                            If oPropertySpecDefault = PropertySpec.EnumDataType.DualUnitList Then
                                                ConvertedDualValue = DisplayDualUnit(Propertyvalue, primaryUnit, alternateUnit, oProperNode.Attributes("PmUnitInternalName").Value, oProperNode.Attributes("AltUnitInternalName").Value, IsShowUnit)
                                                If ConvertedDualValue <> "" Then
                                                    SymbolValue += ConvertedDualValue
                                                End If
                                            Else
                                                SymbolValue += Propertyvalue
                                            End If
                                            Dim osuffix As String = oProperNode.Attributes("Suffix").Value

                                            SymbolValue += osuffix
                                        End If

                                    Next
                                End If

                                ' Each entry's text goes to the label identified by the entry's
                                ' InternalName.
                                UpdateDisplayText(acPolyline, DispInterName, SymbolValue)

                            Next
                        End If
                        xdoc = Nothing


                    End If
                    'update display property end here
                End If

                ' The commit happens only after all entries are processed, and any exception
                ' aborts every change made in this call.
                acTrans.Commit()

            Catch ex As System.Exception
                acTrans.Abort()
            Finally
                ' The transaction is disposed in Finally so it is released on both the commit and
                ' the abort path.
                acTrans.Dispose()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Updates the given polyline, then the polyline that FindMatchingHandle returns for it, each
    ''' in its own transaction. Finally it refreshes the system data for that second polyline.
    ''' </summary>
    Public Sub UpdateDisplayPropertyValue(ByVal oConnectionData As HyDrawSystem.Connection, ByVal SymbolId As ObjectId, ByVal Propspec As PropertySpec)
        UpdateDisplayPropertyValueCopy(oConnectionData, SymbolId, Propspec)
        Dim SymbolPLine As Polyline = FindMatchingHandle(SymbolId)
        ' A null id means there is no matching polyline, so only the first update runs.
        If Not SymbolPLine.ObjectId.IsNull Then
            UpdateDisplayPropertyValueCopy(oConnectionData, SymbolPLine.ObjectId, Propspec)
            HyDrawCAD_ObjectsManager.HyDrawObjectsManager.UpdateActiveHyDrawSystem(SymbolPLine.ObjectId, Nothing, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' Builds the label text the same way as UpdateAllDisplayPropertyValue. The results are written
    ''' into the polyline's display xdata instead of to the labels, and the labels are refreshed
    ''' once at the end.
    ''' </summary>
    Public Sub UpdateDisplayPropertyValueCopy(ByVal oConnectionData As HyDrawSystem.Connection, ByVal SymbolId As ObjectId, Propspec As PropertySpec)

        Dim oDisplayPropertie As New DisplayProperties
        Dim oResultBuffer As ResultBuffer = Nothing
        Dim AllDisplayPropertyStr As String = String.Empty
        Using acDocument.LockDocument(Autodesk.AutoCAD.ApplicationServices.DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim acPolyline As Polyline = acTrans.GetObject(SymbolId, OpenMode.ForWrite)

                If acPolyline.ExtensionDictionary.IsNull Then
                    oResultBuffer = Nothing
                Else
                    Dim oDictionary As DBDictionary = TryCast(acTrans.GetObject(acPolyline.ExtensionDictionary,
                                                                        OpenMode.ForRead), DBDictionary)

                    Dim oRecordId As ObjectId
                    Try
                        oRecordId = oDictionary.GetAt("DisplayProperty")
                        Dim oRecord As Xrecord = acTrans.GetObject(oRecordId, OpenMode.ForRead)
                        oResultBuffer = oRecord.Data
                    Catch ex As System.Exception
                        oResultBuffer = Nothing
                    End Try

                    Dim SymbolValue As String = String.Empty
                    AllDisplayPropertyStr = PublicFunctions.GetStrFromBuffer(oResultBuffer)
                    If AllDisplayPropertyStr <> String.Empty Then
                        Dim xdoc As New Xml.XmlDocument
                        xdoc.XmlResolver = Nothing
                        Try
                            xdoc.LoadXml(AllDisplayPropertyStr)
                        Catch ex As System.Exception

                        End Try

                        If xdoc.ChildNodes.Count > 0 Then
                            Dim oProperNode As Xml.XmlNode = Nothing


                            For RootNodeCount As Integer = 0 To xdoc.ChildNodes.Item(0).ChildNodes.Count - 1
                                Dim DispInterName As String = xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).Attributes("InternalName").Value
                                Dim DisplayPropName As String = xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).Attributes("DisplayName").Value

                                If xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).Attributes.Item(0).HasChildNodes = True Then
                                    SymbolValue = String.Empty
                                    For othchildrenCount As Integer = 0 To xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).ChildNodes.Count - 1
                                        oProperNode = xdoc.ChildNodes.Item(0).ChildNodes.Item(RootNodeCount).ChildNodes.Item(othchildrenCount)
                                        Dim PropertyName As String = oProperNode.Attributes("InternalName").Value
                                        Dim Propertyvalue As String = String.Empty
                                        Dim oPropertySpecDefault As PropertySpec.EnumDataType
                                        If oProperNode.Attributes("IsDesignProperty").Value = False Then
                                            If oConnectionData.ModelData.PropertyExists(PropertyName) Then

                                                Propertyvalue = oConnectionData.ModelData.Item(PropertyName).Value

                                                oPropertySpecDefault = oConnectionData.ModelData.Item(PropertyName).Datatype
                                            End If
                                        Else
                                            If oConnectionData.DesignData.PropertyExists(PropertyName) Then
                                                Propertyvalue = oConnectionData.DesignData.Item(PropertyName).Value

                                                oPropertySpecDefault = oConnectionData.DesignData.Item(PropertyName).Datatype
                                            End If
                                        End If

                                        If Propertyvalue <> "" Then

                                            Dim oPrefix As String = oProperNode.Attributes("Prefix").Value
                                            SymbolValue += oPrefix
                                            Dim IsShowUnit As Boolean = oProperNode.Attributes("ShowUnit").Value
                                            Dim primaryUnit As String = String.Empty
                                            Dim alternateUnit As String = String.Empty
                                            primaryUnit = oProperNode.Attributes("PrimaryUnit").Value
                                            alternateUnit = oProperNode.Attributes("AlternateUnit").Value
                                            Dim ConvertedDualValue As String = ""
                                            If oPropertySpecDefault = PropertySpec.EnumDataType.DualUnitList Then
                                                ConvertedDualValue = DisplayDualUnit(Propertyvalue, primaryUnit, alternateUnit, oProperNode.Attributes("PmUnitInternalName").Value, oProperNode.Attributes("AltUnitInternalName").Value, IsShowUnit)
                                                If ConvertedDualValue <> "" Then
                                                    SymbolValue += ConvertedDualValue
                                                End If
                                            Else
                                                SymbolValue += Propertyvalue
                                            End If
                                            Dim osuffix As String = oProperNode.Attributes("Suffix").Value

                                            SymbolValue += osuffix
                                        End If

                                    Next
                                End If

                                ' Reference-edit mode uses a different xdata writer. Both writers
                                ' take the open transaction, so their writes commit or abort with
                                ' it.
                                If PublicFunctions.IsRefEditMode(acDocument) Then
                                    UpdateDispXDataNew(acPolyline, DispInterName, SymbolValue, acTrans)
                                Else
                                    UpdateDispXData(acPolyline, DispInterName, SymbolValue, acTrans)
                                End If

                            Next
                        End If

                        ' The refresh runs once, after every entry's xdata has been written and
                        ' before the commit.
                        RefreshDisplayText(acPolyline.ObjectId, Nothing, Nothing)
                        xdoc = Nothing


                    End If
                    'update display property end here
                End If

                ' Nothing is saved unless every step above succeeds; an exception aborts the whole
                ' update for this polyline.
                acTrans.Commit()

            Catch ex As System.Exception
                acTrans.Abort()
            Finally
                acTrans.Dispose()
            End Try
        End Using

    End Sub
#End Region

End Class
