' Reads and writes the connection properties that an entity keeps as one XML string in an Xrecord
' named "VESTHyDraw" under its extension dictionary. On reading, GetXRecordData fetches the
' buffer, which becomes a string and then XML; its ModelData, DesignData and InternalProperties
' sections become PropertySpec collections on a HyDrawSystem.Connection, and displayable entries
' are added to its symbol. On writing, UpadatePropertyValue and UpadateConnectionType load the
' same XML, change Value attributes, and store it back through AddXRecordData. The class-level
' acDocument and ObjConnectionConfig are shared; ObjConnectionConfig is created on first use, and
' the one-argument GetXRecordData and UpadatePropertyValue start transactions on whatever
' acDocument holds.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports HyDrawCAD2024_Utility.Utility
Imports HyDrawSystem
Imports HyDrawCAD2024_Utility.ConnectionConfig
Imports VestLocalization.ResManager

Imports Autodesk.AutoCAD.Colors

Imports System.Xml


Partial Public Class ConnectionProperties

    ''' <summary>
    ''' Returns the text between the first "{" and the next "}" of a display name, e.g. "Pressure
    ''' {bar}" splits into "Pressure " and "bar}", giving "bar"; a name without "{" gives an empty
    ''' string.
    ''' </summary>
    Private Function GetUnitsString(ByVal DisplayName As String) As String
        If DisplayName.Contains("{") Then
            Dim words As String()
            ' Only the second piece is used, so for "A {x} {y}" the result is "x " because the
            ' later braces are dropped or ignored.
            words = DisplayName.Split(New [Char]() {"{"c})
            Return words(1).Replace("}", String.Empty)
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Fills HydrwObject from the entity's stored XML inside the caller's transaction; an entity
    ''' with no Xrecord, or XML that does not parse, leaves HydrwObject untouched.
    ''' </summary>
    Public Sub ReadConnectionModelProperties(ByVal actrans As Transaction, ByVal oEntity As Entity, ByRef HydrwObject As HyDrawSystem.Connection)
        Dim ExtDctResBuff As ResultBuffer = GetXRecordData(actrans, oEntity)
        If ExtDctResBuff Is Nothing Then Exit Sub

        ' Display entries for the symbol are built only when this is False, so ISO-displayed
        ' symbols get model and design properties but no display property list.
        Dim IsISO As Boolean = SymbolWithISODisplayProperty(actrans, oEntity)
        Dim PropsXmlString As String = PublicFunctions.GetStrFromBuffer(ExtDctResBuff)
        Dim oPropSpec As PropertySpec


        ' A malformed XML string ends the read silently instead of raising, so callers cannot tell
        ' a bad record from an empty one.
        Dim xmldoc As New Xml.XmlDocument
        Try
            xmldoc.LoadXml(PropsXmlString)
        Catch ex As Exception
            Exit Sub
        End Try
        'Reading Model Data
        Dim sectionName As String
        ' The sections are the children of the document's first child node; section names are
        ' matched case-sensitively, and unknown sections are skipped.
        If xmldoc.ChildNodes.Item(0).ChildNodes.Count > 0 Then
            sectionName = String.Empty
            ' Sections are handled in document order, and each one appends to HydrwObject, so a
            ' repeated section adds its properties twice.
            For i As Integer = 0 To xmldoc.ChildNodes.Item(0).ChildNodes.Count - 1
                If xmldoc.ChildNodes.Item(0).ChildNodes.Item(i).Name = "ModelData" Then

                    Dim oNode As XmlNode
                    For Each oNode In xmldoc.ChildNodes.Item(0).ChildNodes.Item(i).ChildNodes

                        oPropSpec = New PropertySpec
                        ' InternalName, DisplayName, Value, SortKey and DataType are required
                        ' here; a missing attribute makes GetNamedItem return Nothing and the read
                        ' throws out of this method.
                        oPropSpec.InternalName = oNode.Attributes.GetNamedItem("InternalName").InnerText
                        oPropSpec.Name = oNode.Attributes.GetNamedItem("DisplayName").InnerText
                        oPropSpec.Value = oNode.Attributes.GetNamedItem("Value").InnerText.Trim
                        ' CInt uses the current culture and throws on non-numeric text, which also
                        ' ends the whole read.
                        oPropSpec.SortKey = CInt(oNode.Attributes.GetNamedItem("SortKey").InnerText)
                        oPropSpec.Datatype = oNode.Attributes.GetNamedItem("DataType").InnerText

                        ' UnitCategory is optional; when it is missing or not numeric the property
                        ' keeps its default category.
                        Try
                            oPropSpec.UnitCategory = CInt(oNode.Attributes.GetNamedItem("UnitCategory").InnerText)
                        Catch
                        End Try

                        ' InitalValue keeps the value as loaded, so later edits can be compared
                        ' against it.
                        oPropSpec.InitalValue = oPropSpec.Value
                        oPropSpec.Visible = True
                        If oPropSpec.Datatype = PropertySpec.EnumDataType.List Then
                            oPropSpec.ShowList = True
                        End If

                        ' In ModelData the DisplayInDrawing attribute is optional; if it is absent
                        ' or not a Boolean, Displayable keeps its default.
                        Try
                            Dim oDisplay As Boolean = CBool(oNode.Attributes.GetNamedItem("DisplayInDrawing").InnerText)
                            If oDisplay = True Then
                                oPropSpec.Displayable = True
                            Else
                                oPropSpec.Displayable = False
                            End If
                        Catch ex As Exception
                        End Try
                        ' The property is added before its display entry is built, so the model
                        ' list holds every node even when no display entry follows.
                        HydrwObject.ModelData.AddProperty(oPropSpec)

                        If IsISO = False Then
                            If oPropSpec.Displayable = True Then
                                Dim oDispSpec As DisplayPropertySpec
                                Dim VisibleDispProp As Boolean = False
                                ' DirectCast requires the entity to be a Polyline; any other
                                ' entity type throws here when a displayable property is met.
                                If IsPropertyVisible(DirectCast(oEntity, Polyline), oPropSpec.InternalName, actrans) = True Then
                                    VisibleDispProp = True
                                Else
                                    VisibleDispProp = False
                                End If
                                oDispSpec = New DisplayPropertySpec(oPropSpec.InternalName, oPropSpec.Name, VisibleDispProp)
                                ' The IsDesignProperty flag is what tells the display entry which
                                ' collection, model or design, its name refers to.
                                oDispSpec.IsDesignProperty = False
                                HydrwObject.Symbol.DisplayProperties.Add(oDispSpec)
                            End If
                        End If

                        oPropSpec = Nothing
                    Next
                ElseIf xmldoc.ChildNodes.Item(0).ChildNodes.Item(i).Name = "DesignData" Then
                    Dim oNode As XmlNode
                    For Each oNode In xmldoc.ChildNodes(0).ChildNodes(i).ChildNodes
                        ' Design properties are read like model ones but carry no SortKey, and
                        ' they are not marked Visible here.
                        oPropSpec = New PropertySpec
                        oPropSpec.InternalName = oNode.Attributes.GetNamedItem("InternalName").InnerText
                        oPropSpec.Name = oNode.Attributes.GetNamedItem("DisplayName").InnerText
                        oPropSpec.Value = oNode.Attributes.GetNamedItem("Value").InnerText.Trim
                        oPropSpec.Datatype = oNode.Attributes.GetNamedItem("DataType").InnerText

                        Try
                            oPropSpec.UnitCategory = CInt(oNode.Attributes.GetNamedItem("UnitCategory").InnerText)
                        Catch
                        End Try

                        oPropSpec.InitalValue = oPropSpec.Value

                        If oPropSpec.Datatype = PropertySpec.EnumDataType.List Then
                            oPropSpec.ShowList = True
                        End If

                        ' Unlike ModelData, DisplayInDrawing is required and unguarded in
                        ' DesignData, so a missing or non-Boolean value propagates out of this
                        ' method.
                        Dim oDisplay As Boolean = CBool(oNode.Attributes.GetNamedItem("DisplayInDrawing").InnerText)
                        If oDisplay = True Then
                            oPropSpec.Displayable = True
                        Else
                            oPropSpec.Displayable = False
                        End If
                        HydrwObject.DesignData.AddProperty(oPropSpec)

                        If IsISO = False Then
                            If oPropSpec.Displayable = True Then
                                Dim oDispSpec As DisplayPropertySpec
                                Dim VisibleDispProp As Boolean = False
                                If IsPropertyVisible(DirectCast(oEntity, Polyline), oPropSpec.InternalName, actrans) = True Then
                                    VisibleDispProp = True
                                Else
                                    VisibleDispProp = False
                                End If
                                oDispSpec = New DisplayPropertySpec(oPropSpec.InternalName, oPropSpec.Name, VisibleDispProp)
                                oDispSpec.IsDesignProperty = True
                                HydrwObject.Symbol.DisplayProperties.Add(oDispSpec)
                            End If
                        End If
                        oPropSpec = Nothing
                    Next
                ElseIf xmldoc.ChildNodes.Item(0).ChildNodes.Item(i).Name = "InternalProperties" Then
                    ' The Application value, found by a case-insensitive search for an
                    ' "APPLICATION" entry, decides which connection lines and types are offered
                    ' below.
                    Dim ApplicationType As String = GetApplication(xmldoc.ChildNodes.Item(0).ChildNodes.Item(i))
                    ' sectionName is still the empty string here, so that is what is passed as the
                    ' physical connection type.
                    HydrwObject.InternalProperties = GetInternalPropertyDataFromXMLNode(xmldoc.ChildNodes.Item(0).ChildNodes.Item(i), ApplicationType, sectionName)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the Value of the first child whose InternalName is "APPLICATION" in any case, or an
    ''' empty string when none exists; every child must carry InternalName.
    ''' </summary>
    Private Function GetApplication(ByVal oNode As XmlNode) As String
        For i As Integer = 0 To oNode.ChildNodes.Count - 1
            If oNode.ChildNodes.Item(i).Attributes.GetNamedItem("InternalName").InnerText.ToUpperInvariant = "APPLICATION" Then
                Return oNode.ChildNodes.Item(i).Attributes.GetNamedItem("Value").InnerText
            End If
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Maps an application ID to its name: 1 Hydraulic, 2 Pneumatic, 3 Electrical, and any other
    ''' number falls back to Hydraulic.
    ''' </summary>
    Private Function GetApplicationString(ByVal AppID As Integer) As String
        If AppID = 1 Then
            Return "Hydraulic"
        ElseIf AppID = 2 Then
            Return "Pneumatic"
        ElseIf AppID = 3 Then
            Return "Electrical"
        Else
            Return "Hydraulic"
        End If
    End Function

    ''' <summary>
    ''' Builds an InternalProps collection from an InternalProperties node, adding one PropertySpec
    ''' per child in order and attaching selection lists to the Connection and ConnectionType
    ''' entries.
    ''' </summary>
    Public Function GetInternalPropertyDataFromXMLNode(ByVal InternalPropsXMLNode As XmlNode, ByVal ApplicationType As String, ByVal PhysicalConnectionType As String) As HyDrawSystem.InternalProps

        ' A missing node gives Nothing rather than an empty collection, so callers must check for
        ' it.
        If InternalPropsXMLNode Is Nothing Then Return Nothing

        Dim InternalProps As New HyDrawSystem.InternalProps
        Dim oPropSpec As PropertySpec

        Dim xmlInternalProp As XmlNode, i As Integer
        Dim IsNewFormat As Boolean
        ' IfVersionExist returns False when a "VERSION" entry exists, so nodes that contain one
        ' take the first branch below and nodes without one take the second.
        IsNewFormat = IfVersionExist(InternalPropsXMLNode)
        If IsNewFormat = False Then '/Old format
            For i = 0 To InternalPropsXMLNode.ChildNodes.Count - 1
                oPropSpec = New PropertySpec
                xmlInternalProp = InternalPropsXMLNode.ChildNodes.Item(i)
                oPropSpec.InternalName = xmlInternalProp.Attributes.GetNamedItem("InternalName").InnerText

                ' The ITEMID entry always shows the localized "Label" text instead of its stored
                ' DisplayName; the match ignores case.
                If oPropSpec.InternalName.ToUpperInvariant.Equals("ITEMID") = True Then
                    oPropSpec.Name = oResManager.GetString("Label")
                Else
                    oPropSpec.Name = xmlInternalProp.Attributes.GetNamedItem("DisplayName").InnerText

                End If
                ' The value is not trimmed here, unlike model and design values.
                oPropSpec.Value = xmlInternalProp.Attributes.GetNamedItem("Value").InnerText
                oPropSpec.InitalValue = oPropSpec.Value
                ' This comparison is case-sensitive, unlike the ITEMID check above.
                If oPropSpec.InternalName = "Connection" Then
                    If ObjConnectionConfig Is Nothing Then ObjConnectionConfig = New HyDrawCAD2024_Utility.ConnectionConfig
                    With ObjConnectionConfig
                        Dim objConnLine As HyDrawCAD2024_Utility.ConnectionConfig.Connections = .ConnectionLines

                        Dim AppFilLst() As String
                        Dim j As Integer = 0
                        ' Filters the configured connection lines by the section's application,
                        ' e.g. lines A (app 1), B (app 3) and C (app 2) give {A, C} for
                        ' "Pneumatic" and {B} for "Electrical".
                        For k As Integer = 0 To .ConnectionLinesLst.Length - 1
                            Dim objConnectionInternalName As String = objConnLine.InternalNameByName(.ConnectionLinesLst(k))
                            Dim objAppID As Integer = objConnLine.GetApplicationType(objConnectionInternalName)
                            Dim objApplicationType As String = GetApplicationString(objAppID)
                            ' Any application other than Hydraulic or Pneumatic, including an
                            ' empty one, takes the Electrical filter.
                            If ApplicationType.ToUpperInvariant = "Hydraulic".ToUpperInvariant Or ApplicationType.ToUpperInvariant = "Pneumatic".ToUpperInvariant Then
                                If objApplicationType.ToUpperInvariant = "Hydraulic".ToUpperInvariant Or objApplicationType.ToUpperInvariant = "Pneumatic".ToUpperInvariant Then
                                    ' The array grows one slot per match, so it stays Nothing when
                                    ' nothing matches.
                                    ReDim Preserve AppFilLst(j)
                                    AppFilLst(j) = .ConnectionLinesLst(k)
                                    j = j + 1
                                End If
                            Else
                                If objApplicationType.ToUpperInvariant = "Electrical".ToUpperInvariant Then
                                    ReDim Preserve AppFilLst(j)
                                    AppFilLst(j) = .ConnectionLinesLst(k)
                                    j = j + 1
                                End If
                            End If

                        Next
                        ' With no matching line, the list falls back to the node's own Connection
                        ' value, so the palette still has exactly one entry to select.
                        If IsNothing(AppFilLst) Then
                            ReDim AppFilLst(0)
                            AppFilLst(0) = GetConnectionLine(InternalPropsXMLNode)
                        End If

                        oPropSpec.ShowList = True
                        oPropSpec.Displayable = False
                        oPropSpec.SelectionList = AppFilLst 'If already drawn variable contains only one value, which has to be selected in the combobox when property palette loads


                    End With
                    oPropSpec.Visible = True

                End If
                ' Fluid applications get four localized connection kinds, while every other
                ' application gets only "Wire"; in both cases the entry is a list and is not
                ' drawn.
                If oPropSpec.InternalName = "ConnectionType" Then
                    If ApplicationType.ToUpperInvariant = "Hydraulic".ToUpperInvariant Or ApplicationType.ToUpperInvariant = "Pneumatic".ToUpperInvariant Then
                        Dim selconTyp(3) As String
                        selconTyp(0) = GetResManagerObject.GetString("Pipe")
                        selconTyp(1) = GetResManagerObject.GetString("Tube")
                        selconTyp(2) = GetResManagerObject.GetString("Hose")
                        selconTyp(3) = GetResManagerObject.GetString("DrillHole")

                        oPropSpec.ShowList = True
                        oPropSpec.Displayable = False

                        oPropSpec.SelectionList = selconTyp
                    Else
                        Dim selconTyp(0) As String
                        selconTyp(0) = GetResManagerObject.GetString("Wire")

                        oPropSpec.Displayable = False
                        oPropSpec.Displayable = False
                        oPropSpec.ShowList = True

                        oPropSpec.SelectionList = selconTyp
                    End If
                End If
                InternalProps.AddProperty(oPropSpec)
            Next
        Else
            ' Here ConnectionType offers every configured connection line with no application
            ' filter, and Connection gets no list.
            For i = 0 To InternalPropsXMLNode.ChildNodes.Count - 1
                oPropSpec = New PropertySpec
                xmlInternalProp = InternalPropsXMLNode.ChildNodes.Item(i)
                oPropSpec.InternalName = xmlInternalProp.Attributes.GetNamedItem("InternalName").InnerText

                If oPropSpec.InternalName.ToUpperInvariant.Equals("ITEMID") = True Then
                    oPropSpec.Name = oResManager.GetString("Label")
                Else
                    oPropSpec.Name = xmlInternalProp.Attributes.GetNamedItem("DisplayName").InnerText

                End If
                oPropSpec.Value = xmlInternalProp.Attributes.GetNamedItem("Value").InnerText
                oPropSpec.InitalValue = oPropSpec.Value
                If oPropSpec.InternalName = "ConnectionType" Then
                    If ObjConnectionConfig Is Nothing Then ObjConnectionConfig = New HyDrawCAD2024_Utility.ConnectionConfig
                    With ObjConnectionConfig
                        oPropSpec.ShowList = True
                        oPropSpec.Displayable = False
                        oPropSpec.SelectionList = .ConnectionLinesLst
                    End With
                    oPropSpec.Visible = True
                End If
                InternalProps.AddProperty(oPropSpec)
            Next
        End If
        Return InternalProps
    End Function
    ''' <summary>
    ''' Returns the Value of the first child whose InternalName is "CONNECTION" in any case, or an
    ''' empty string.
    ''' </summary>
    Private Function GetConnectionLine(ByVal oNode As XmlNode) As String
        For i As Integer = 0 To oNode.ChildNodes.Count - 1
            If oNode.ChildNodes.Item(i).Attributes.GetNamedItem("InternalName").InnerText.ToUpperInvariant = "CONNECTION" Then
                Return oNode.ChildNodes.Item(i).Attributes.GetNamedItem("Value").InnerText
            End If
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns False as soon as a "VERSION" entry is found and True only when none exists; every
    ''' child must carry InternalName.
    ''' </summary>
    Private Function IfVersionExist(ByVal oNode As XmlNode) As Boolean
        For i As Integer = 0 To oNode.ChildNodes.Count - 1
            If oNode.ChildNodes.Item(i).Attributes.GetNamedItem("InternalName").InnerText.ToUpperInvariant = "VERSION" Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the "VESTHyDraw" Xrecord from the entity's extension dictionary inside the given
    ''' transaction; a missing dictionary, a missing entry or any other error gives Nothing.
    ''' </summary>
    Friend Function GetXRecordData(ByVal Trans As Transaction, ByVal oEntity As Entity) As ResultBuffer
        Try
            Dim EntExtDict As DBDictionary
            If oEntity.ExtensionDictionary.IsNull Then
                Return Nothing
            End If
            EntExtDict = DirectCast(Trans.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
            Try
                ' GetAt throws when the key is absent, and the inner Catch turns that into
                ' Nothing.
                Dim ID As ObjectId = EntExtDict.GetAt("VESTHyDraw")
                Dim xrec As Xrecord = DirectCast(Trans.GetObject(ID, OpenMode.ForRead), Xrecord)
                Dim DctBuff As ResultBuffer = xrec.Data
                Return DctBuff
            Catch ex As Exception
                Return Nothing
            End Try
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sets the Value of the first node in the named section whose InternalName matches the given
    ''' property, then writes the whole XML back to the entity.
    ''' </summary>
    Private Sub UpadatePropertyValue(ByVal oEntiy As Entity, ByVal PropSpec As PropertySpec, ByVal SectionName As String)

        ' The read runs in its own transaction on acDocument, separate from the write transaction
        ' started below.
        Dim PropsXmlString As String = GetPropertiesXMLStringFromEntity(oEntiy)
        Try
            Dim xmldoc As New Xml.XmlDocument
            Try
                xmldoc.LoadXml(PropsXmlString)
            Catch ex As Exception
                Exit Sub
            End Try

            If xmldoc.ChildNodes.Item(0).ChildNodes.Count > 0 Then
                For i As Integer = 0 To xmldoc.ChildNodes.Item(0).ChildNodes.Count - 1
                    If xmldoc.ChildNodes.Item(0).ChildNodes(i).Name = SectionName Then
                        Dim oNode As XmlNode
                        For Each oNode In xmldoc.ChildNodes.Item(0).ChildNodes(i).ChildNodes
                            ' InternalName matching is case-sensitive; when no node matches,
                            ' nothing is written.
                            If oNode.Attributes.GetNamedItem("InternalName").InnerText = PropSpec.InternalName Then
                                oNode.Attributes.GetNamedItem("Value").InnerText = PropSpec.Value
                                'MODIFY EXTENDED PROPERTY

                                Dim DctBuffer As ResultBuffer = PublicFunctions.GetBufferFromString(xmldoc.InnerXml, "VESTHyDraw")

                                'ADD XRECORD DATA
                                Dim actrans As Transaction = acDocument.TransactionManager.StartTransaction()
                                ' The write is committed on success and aborted on any error, and
                                ' the outer Catch swallows all other failures, so the caller is
                                ' never told whether the update happened.
                                Try
                                    AddXRecordData(actrans, oEntiy, DctBuffer)

                                    actrans.Commit()
                                Catch ex As Exception
                                    actrans.Abort()
                                Finally
                                    actrans.Dispose()
                                End Try
                                ' Only the first matching node is changed and written.
                                Exit Sub
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Restyles a connection polyline for a new connection type and updates its Application,
    ''' Connection and InternalName entries, all in one transaction under a document lock.
    ''' </summary>
    Public Sub UpadateConnectionType(ByVal objId As ObjectId, ByVal ConType As String)
        acDocument = Application.DocumentManager.MdiActiveDocument
        Dim acTrans As Transaction = acDocument.TransactionManager.StartTransaction()
        ' The lock is taken after the transaction starts and is released after the transaction is
        ' disposed in the Finally block.
        Dim docLock As DocumentLock = acDocument.LockDocument()
        ' Check open the object for write
        Try
            ' The implicit cast to Polyline throws for other entity types; the Catch then aborts
            ' the transaction.
            Dim EntPLine As Polyline = acTrans.GetObject(objId, OpenMode.ForWrite)

            Dim PropsXmlString As String = GetPropertiesXMLStringFromEntity(EntPLine)

            ' Exiting inside Try still runs Finally, so the uncommitted transaction is disposed
            ' and nothing changes.
            If PropsXmlString = String.Empty Then Exit Sub

            Dim ConTypeNew As String

            ConTypeNew = ConType
            ' Only the stored InternalName is renamed, e.g. "control" is saved as "Pilot"; the
            ' lookup below still matches on the original ConType.
            If ConType.ToUpperInvariant = "CONTROL" Then
                ConTypeNew = "Pilot"
            ElseIf ConType.ToUpperInvariant = "RESERVOIR" Then
                ConTypeNew = "Tank"
            End If

            If ObjConnectionConfig Is Nothing Then ObjConnectionConfig = New HyDrawCAD2024_Utility.ConnectionConfig

            Dim ObjConnection As HyDrawCAD2024_Utility.ConnectionConfig.Connections = ObjConnectionConfig.ConnectionLines
            Dim ConName As String = ConType
            Dim AppName As String = String.Empty
            ' The first configured type whose InternalName or ConnectionTypeName equals ConType,
            ' ignoring case, wins; with no match, ConName stays ConType, AppName stays empty and
            ' the line keeps its look.
            For i As Integer = 0 To ObjConnection.ConnectionTypes.Length - 1
                Dim ConnectionInternalName As String = ObjConnection.ConnectionTypes(i).InternalName
                If ConnectionInternalName.ToLowerInvariant = ConType.ToLowerInvariant Or ObjConnection.ConnectionTypes(i).ConnectionTypeName.ToUpperInvariant = ConType.ToUpperInvariant Then
                    ConName = ObjConnection.ConnectionTypes(i).ConnectionTypeName
                    AppName = GetApplicationString(ObjConnection.ConnectionTypes(i).ApplicationID)
                    ' Layer, linetype, colour, lineweight and linetype scale are all taken from
                    ' the matched type.
                    EntPLine.LayerId = PublicFunctions.GetLayerID(acDocument, acTrans, ObjConnection.ConnectionTypes(i).Layer)
                    EntPLine.Linetype = ObjConnection.ConnectionTypes(i).LinePattern

                    'Only Color
                    If ObjConnection.ConnectionTypes(i).ConnectionLineColor.ToUpperInvariant = "BYLAYER" Then
                        ' A BYLAYER setting applies a ByLayer colour, so the line follows its
                        ' layer.
                        EntPLine.Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                    Else
                        Dim MyColor As Autodesk.AutoCAD.Colors.Color

                        ' LineColor must convert to a Short color index; text that does not
                        ' convert throws, and the whole change is aborted.
                        MyColor = Color.FromColorIndex(ColorMethod.None, CShort(ObjConnection.ConnectionTypes(i).LineColor))
                        EntPLine.Color = MyColor
                    End If

                    If ObjConnection.ConnectionTypes(i).LineWeight.ToUpperInvariant = "BYLAYER" Then
                        EntPLine.LineWeight = LineWeight.ByLayer
                    Else
                        Dim sLineWeight As String
                        ' The unit is stripped before the remaining text is mapped to an AutoCAD
                        ' lineweight.
                        sLineWeight = PublicFunctions.RemoveUnit(ObjConnection.ConnectionTypes(i).LineWeight)
                        EntPLine.LineWeight = PublicFunctions.SelectLineWeight(sLineWeight)
                    End If

                    Dim scale As Double
                    ' TryParse uses the invariant culture, so "0.5" parses the same on every
                    ' locale. Any text that does not parse gives a scale of 1.
                    If Double.TryParse(ObjConnection.ConnectionTypes(i).LineTypeScale, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, scale) = False Then scale = 1
                    EntPLine.LinetypeScale = scale
                    Exit For
                End If
            Next
            Dim xmldoc As New Xml.XmlDocument
            Try
                xmldoc.LoadXml(PropsXmlString)
            Catch ex As Exception
                ' A bad XML string leaves this Sub before Commit, so the styling changes made
                ' above are discarded too.
                Exit Sub
            End Try

            If xmldoc.ChildNodes.Item(0).ChildNodes.Count > 0 Then
                For i As Integer = 0 To xmldoc.ChildNodes.Item(0).ChildNodes.Count - 1
                    If xmldoc.ChildNodes.Item(0).ChildNodes(i).Name = "InternalProperties" Then
                        Dim oNode As XmlNode
                        For Each oNode In xmldoc.ChildNodes.Item(0).ChildNodes(i).ChildNodes
                            ' These names are compared case-sensitively, and with no configured
                            ' match, Application is written as an empty string.
                            If oNode.Attributes.GetNamedItem("InternalName").InnerText = "Application" Then
                                oNode.Attributes.GetNamedItem("Value").InnerText = AppName
                            ElseIf oNode.Attributes.GetNamedItem("InternalName").InnerText = "Connection" Then
                                oNode.Attributes.GetNamedItem("Value").InnerText = ConName
                            ElseIf oNode.Attributes.GetNamedItem("InternalName").InnerText = "InternalName" Then
                                oNode.Attributes.GetNamedItem("Value").InnerText = ConTypeNew
                            End If
                        Next
                    End If
                Next

                ' The XML is written back only when the root has children; otherwise only the
                ' styling is committed.
                Dim DctBuffer As ResultBuffer = PublicFunctions.GetBufferFromString(xmldoc.InnerXml, "VESTHyDraw")
                ' A failed Xrecord write is swallowed, so the styling changes are still committed.
                Try
                    AddXRecordData(acTrans, EntPLine, DctBuffer)
                Catch ex As Exception
                End Try
            End If

            acTrans.Commit()
        Catch es As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
            docLock.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the entity's stored XML as text, read through the transaction-owning overload of
    ''' GetXRecordData.
    ''' </summary>
    Private Function GetPropertiesXMLStringFromEntity(ByVal oEntity As Entity) As String
        Dim ExtDctResBuff As ResultBuffer = GetXRecordData(oEntity)
        Dim PropsXmlString As String = PublicFunctions.GetStrFromBuffer(ExtDctResBuff)
        Return PropsXmlString
    End Function
    ''' <summary>
    ''' Wraps the two-argument read in its own transaction on acDocument and commits it after
    ''' reading, returning Nothing when no record is found.
    ''' </summary>
    Friend Function GetXRecordData(ByVal oEntity As Entity) As ResultBuffer
        Dim acTrans As Transaction = acDocument.TransactionManager.StartTransaction()
        Dim ResBuff As ResultBuffer = Nothing
        Try
            ResBuff = GetXRecordData(acTrans, oEntity)
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
        Return ResBuff

    End Function
End Class
