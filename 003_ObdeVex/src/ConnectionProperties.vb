' Changes and queries the properties of connection-line polylines in an AutoCAD drawing. Changing
' a connection type finds the configured type by name, restyles the polyline, and stores the type
' name, internal name and connector type as internal properties. The public change methods apply
' each edit first to the given line, then to the polyline that FindMatchingHandle returns, and
' notify HyDrawObjectsManager for that second line. The visibility and label queries follow a
' label handle stored on the line, accept the MText only if its own stored line handle points back
' at that line, and then read its "HyDrawConTextVisible" XData. In reference-edit mode they scan
' model space for the label instead. A physical type change erases the old labels, rewrites the
' line's XRecord XML, saves the new display properties, and then adds or refreshes labels.
Imports System.Data
Imports System.Data.Odbc
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports Acad = Autodesk.AutoCAD

Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Colors
Imports HyDrawSystem
Imports System.Data.SqlClient

Imports HyDrawCAD_DataInterface

Imports VestLocalization.ResManager


Partial Public Class ConnectionProperties


    Private displayPropCol As HyDrawSystem.Properties

    ''' <summary>
    ''' Settings, units, utility and symbol helpers are built once in New and shared by every
    ''' method; ChangePhysicalConnectionPropertiesForUpdateDrawing rebuilds ObjSettingsutility or
    ''' ObjSymProp if either has become Nothing.
    ''' </summary>
    Private ObjSettingsutility As HyDrawCAD2024_Utility.Settings = Nothing, ObjHyDrawUnits As HyDrawCAD2024_Utility.HyDrawUnits = Nothing
    Private ObjConnectionConfig As HyDrawCAD2024_Utility.ConnectionConfig = Nothing
    Private ObjSymProp As HyDrawCAD_InsertSymbol.SymbolProperty = Nothing, objcutility As HyDrawCAD2024_Utility.CUtility = Nothing
    Private acDocument As Autodesk.AutoCAD.ApplicationServices.Document
    Private oResManager As VestLocalization.ResManager

    ''' <summary>
    ''' Created on first use by GetHyDrawDataObject, so every caller of that method shares one
    ''' instance.
    ''' </summary>
    Private oDataInterface As HyDrawCAD_DataInterface.HyDrawGenData = Nothing
    'Creating Instances for classes
    Public Sub New(ByVal Doc As Document)
        acDocument = Doc
        ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        ObjHyDrawUnits = New HyDrawCAD2024_Utility.HyDrawUnits(acDocument, False)
        ObjConnectionConfig = New HyDrawCAD2024_Utility.ConnectionConfig
        objcutility = New HyDrawCAD2024_Utility.CUtility
        ' SymbolProperty takes the utility, settings and units objects, so it has to be built
        ' after all three of them.
        ObjSymProp = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjHyDrawUnits)

        ' Called only to fill oResManager. GetConnectionTypeInternalName uses that field without a
        ' Nothing check, so it depends on this call.
        GetResManagerObject()
    End Sub

    ''' <summary>
    ''' Lazy accessor: the first call creates the resource manager, and later calls return the same
    ''' object.
    ''' </summary>
    Private Function GetResManagerObject() As VestLocalization.ResManager
        If oResManager Is Nothing Then
            oResManager = New VestLocalization.ResManager
        End If
        Return oResManager
    End Function

    Private Function GetHyDrawDataObject() As HyDrawCAD_DataInterface.HyDrawGenData
        If oDataInterface Is Nothing Then
            oDataInterface = New HyDrawCAD_DataInterface.HyDrawGenData
        End If
        Return oDataInterface
    End Function


    ''' <summary>
    ''' Writes the property into the "InternalProperties" group of the entity.
    ''' ChangeConnectionTypeCopy routes its property writes through here, so each of those writes
    ''' also reaches the matching line.
    ''' </summary>
    Public Sub UpadateInternalPropertyValue(ByVal oEntiy As Entity, ByVal PropSpec As HyDrawSystem.PropertySpec)


        UpadatePropertyValue(oEntiy, PropSpec, "InternalProperties")

        'Update the matching connection line as well
        Dim oHyDrawLine As Autodesk.AutoCAD.DatabaseServices.Polyline = FindMatchingHandle(oEntiy.ObjectId)
        ' The result is read without a Nothing check, so this relies on FindMatchingHandle always
        ' returning a polyline object; a null ObjectId is taken to mean there is no matching line.
        If oHyDrawLine.ObjectId.IsNull = False Then
            UpadatePropertyValue(oHyDrawLine, PropSpec, "InternalProperties")
            HyDrawCAD_ObjectsManager.HyDrawObjectsManager.UpdateActiveHyDrawSystem(oHyDrawLine.ObjectId, Nothing, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' ContType.Value carries the connection type name that is looked up in the configuration. The
    ''' given line is restyled first, then its match, each in its own transaction.
    ''' </summary>
    Public Sub ChangeConnectionType(ByVal ConlineID As ObjectId, ByVal ContType As HyDrawSystem.PropertySpec)


        ChangeConnectionTypeCopy(ConlineID, ContType)
        'Update the matching connection line as well
        Dim oHyDrawLine As Autodesk.AutoCAD.DatabaseServices.Polyline = FindMatchingHandle(ConlineID)
        If Not oHyDrawLine.ObjectId.IsNull Then
            ChangeConnectionTypeCopy(oHyDrawLine.ObjectId, ContType)
            HyDrawCAD_ObjectsManager.HyDrawObjectsManager.UpdateActiveHyDrawSystem(oHyDrawLine.ObjectId, Nothing, Nothing)
        End If
    End Sub

    Public Sub ChangeConnectionTypeCopy(ByVal ConlineID As ObjectId, ByVal ContType As HyDrawSystem.PropertySpec)
        Dim strMode As String
        If oResManager Is Nothing Then oResManager = GetResManagerObject()
        ' All styling happens in one transaction. Any exception, such as ConlineID not being a
        ' Polyline at the cast below, aborts it and is swallowed, so the caller gets no signal of
        ' failure.
        Using acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try

                If ObjConnectionConfig Is Nothing Then ObjConnectionConfig = New HyDrawCAD2024_Utility.ConnectionConfig
                Dim ObjConnectionList As HyDrawCAD2024_Utility.ConnectionConfig.Connections = ObjConnectionConfig.ConnectionLines
                For l As Integer = 0 To ObjConnectionList.ConnectionTypes.Length - 1
                    ' The match ignores case and surrounding spaces, so a configured "Pipe"
                    ' matches a value of " pipe ". Exit For below keeps the first match. If no
                    ' type matches, nothing is changed and the empty transaction still commits.
                    If ObjConnectionList.ConnectionTypes(l).ConnectionTypeName.ToLowerInvariant().Trim() = ContType.Value.ToLowerInvariant().Trim() Then

                        Dim InternalName As String = ObjConnectionList.ConnectionTypes(l).InternalName


                        Dim AppID As Integer
                        AppID = ObjConnectionList.ConnectionTypes(l).ApplicationID
                        ' ApplicationID 1 picks the localized "Hydraulic" text and 3 picks
                        ' "Electrical"; no other ID is handled.
                        If AppID = 1 Then
                            strMode = oResManager.GetString("Hydraulic")
                        ElseIf AppID = 3 Then
                            strMode = oResManager.GetString("Electrical")
                        End If

                        Dim resPline As Autodesk.AutoCAD.DatabaseServices.Polyline = acTrans.GetObject(ConlineID, OpenMode.ForWrite)
                        ' The layer named in the configuration is turned into an ID within this
                        ' same transaction.
                        resPline.LayerId = GetLayerID(acDocument, acTrans, ObjConnectionList.ConnectionTypes(l).Layer)

                        resPline.Linetype = ObjConnectionList.ConnectionTypes(l).LinePattern

                        ' This test ignores case, and a "BYLAYER" setting takes the database's
                        ' current entity color (Cecolor). Any other setting builds a color from
                        ' the numeric LineColor index.
                        If (ObjConnectionList.ConnectionTypes(l).ConnectionLineColor.ToUpperInvariant() = "BYLAYER") Then
                            resPline.Color = acDocument.Database.Cecolor
                        Else
                            resPline.Color = Color.FromColorIndex(ColorMethod.None, ObjConnectionList.ConnectionTypes(l).LineColor)
                        End If

                        ' Unlike the color test above, this comparison is case-sensitive, so
                        ' "ByLayer" goes down the RemoveUnit/SelectLineWeight path instead of the
                        ' ByLayer branch.
                        If ObjConnectionList.ConnectionTypes(l).LineWeight = "BYLAYER" Then
                            resPline.LineWeight = Autodesk.AutoCAD.DatabaseServices.LineWeight.ByLayer
                        Else
                            resPline.LineWeight = SelectLineWeight(RemoveUnit(ObjConnectionList.ConnectionTypes(l).LineWeight))
                        End If

                        Dim dblLineTypeScale As Double
                        ' A scale that cannot be parsed falls back to 1, e.g. "abc" gives 1 and
                        ' "0.5" gives 0.5. The parse uses the invariant culture's number format.
                        If (Not Double.TryParse(ObjConnectionList.ConnectionTypes(l).LineTypeScale, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dblLineTypeScale)) Then
                            dblLineTypeScale = 1
                        End If
                        resPline.LinetypeScale = dblLineTypeScale

                        ' Write access is dropped once the styling is set. The same object is then
                        ' passed to the property updates below.
                        resPline.DowngradeOpen()


                        ' Three internal properties are stored in turn: the chosen type name
                        ' itself, then the configured InternalName, then the configured
                        ' ConnectorType.
                        UpadateInternalPropertyValue(resPline, ContType)

                        Dim dispInternalName As New HyDrawSystem.PropertySpec
                        dispInternalName.Name = "Internal Name"
                        dispInternalName.InternalName = "InternalName"
                        dispInternalName.Value = InternalName
                        UpadateInternalPropertyValue(resPline, dispInternalName)

                        Dim dispConnectorType As New HyDrawSystem.PropertySpec
                        dispConnectorType.Name = "Connector Type"
                        dispConnectorType.InternalName = "ConnectorType"
                        dispConnectorType.Value = ObjConnectionList.ConnectionTypes(l).ConnectionType
                        UpadateInternalPropertyValue(resPline, dispConnectorType)
                        ' Disposed inside the transaction before Commit. Exit For then stops the
                        ' search at this first matching type.
                        resPline.Dispose()
                        Exit For
                    End If
                Next l


                ' Reached whether or not any configured type matched.
                acTrans.Commit()
            Catch ex As System.Exception
                acTrans.Abort()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Returns the ID of the "ConLineText" text style and creates it with the ISOCPEUR font if it
    ''' is missing. The table is opened for write only while Add runs. The new record is registered
    ''' with the caller's transaction, so it is kept only if that transaction commits.
    ''' </summary>
    Private Function GetTextStyleID(ByVal acTrans As Transaction) As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim acTextStyleTbl As TextStyleTable
        Dim acTextStyleTblRcd As Autodesk.AutoCAD.DatabaseServices.TextStyleTableRecord
        acTextStyleTbl = acTrans.GetObject(acDocument.Database.TextStyleTableId, OpenMode.ForRead, False)

        If acTextStyleTbl.Has("ConLineText") = False Then
            acTextStyleTblRcd = New Autodesk.AutoCAD.DatabaseServices.TextStyleTableRecord
            acTextStyleTblRcd.Name = "ConLineText"
            acTextStyleTbl.UpgradeOpen()
            acTextStyleTbl.Add(acTextStyleTblRcd)
            acTextStyleTbl.DowngradeOpen()
            acTextStyleTblRcd.Font = New Autodesk.AutoCAD.GraphicsInterface.FontDescriptor("ISOCPEUR", False, False, CType(0, Byte), CType(0, Byte))
            acTrans.AddNewlyCreatedDBObject(acTextStyleTblRcd, True)
        End If
        Return acTextStyleTbl("ConLineText")
    End Function

    ''' <summary>
    ''' Uses the caller's transaction. Outside reference editing, the answer comes from the line's
    ''' MText label, and only if the label's stored line handle equals this line's handle. Any
    ''' exception, or a missing or erased label, gives False.
    ''' </summary>
    Public Function IsPropertyVisible(ByVal Conline As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal InternalName As String, ByVal acTrans As Transaction) As Boolean
        Dim isVisible As Boolean = False
        If IsRefEditMode(acDocument) Then
            Return IsPropertyVisibleRefEdit(Conline, InternalName, acTrans)
        Else
            Try

                Dim handle As String = GetDisplayTextHandle(Conline)
                Dim effedtTextID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                effedtTextID = GetObjectIDFromHandle(handle)
                If Not effedtTextID.IsNull And Not effedtTextID.IsErased Then
                    Dim tempMT As Autodesk.AutoCAD.DatabaseServices.MText = acTrans.GetObject(effedtTextID, OpenMode.ForRead)
                    Dim bIsExplodedConn As Boolean = IsExplodedCon(tempMT, Conline, acTrans)
                    Dim MTCheck As String = GetLineHandleOfDisplayText(tempMT)
                    ' Handle.Value is a Long, so ToString gives decimal text. For example, a
                    ' handle of hex 2A compares as "42", so the label must store the line handle
                    ' in that form.
                    If MTCheck = Conline.Handle.Value.ToString Then
                        isVisible = ReadVisibilityXDataFromDisplayText(tempMT, InternalName)
                    End If

                    tempMT.Dispose()
                End If
            Catch
            End Try
            Return isVisible
        End If

    End Function


    ''' <summary>
    ''' Used during reference editing. It locks the document in ProtectedAutoWrite mode and walks
    ''' model space. For each MText whose stored line handle matches the line, it reads visibility
    ''' from the first such label that carries "HyDrawConTextVisible" XData. Any exception gives
    ''' False.
    ''' </summary>
    Public Function IsPropertyVisibleRefEdit(ByVal Conline As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal InternalName As String, ByVal acTrans As Transaction) As Boolean
        Dim isVisible As Boolean = False

        Dim effedtTextIDCol As New ObjectIdCollection
        Dim MTCollection As New ObjectIdCollection

        Using acLckDocRefEdit As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            Try
                Dim acBlkTbl As BlockTable
                Dim acBlkTblRec As BlockTableRecord
                acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)
                acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), _
                               OpenMode.ForRead)
                Dim tempentity As Entity

                Dim itBlockTableRecord As BlockTableRecordEnumerator

                itBlockTableRecord = acBlkTblRec.GetEnumerator()
                Do While itBlockTableRecord.MoveNext()
                    tempentity = acTrans.GetObject(itBlockTableRecord.Current, OpenMode.ForRead)
                    If TypeOf tempentity Is MText Then
                        Dim tempMT As MText = tempentity
                        Dim MTHandle As String = tempMT.Handle.Value
                        Dim bIsExplodedConn As Boolean = IsExplodedCon(tempMT, Conline, acTrans)
                        Dim MTCheck As String = GetLineHandleOfDisplayText(tempMT)
                        Dim strConlineOriginalHandle As String = oEntOriginalHandle(Conline)
                        ' A label counts as belonging to the line if its stored handle equals
                        ' either the value from oEntOriginalHandle or the line's current handle.
                        If MTCheck = strConlineOriginalHandle Or MTCheck = Conline.Handle.Value.ToString Then
                            Dim AppDataBuff As ResultBuffer = tempMT.GetXDataForApplication("HyDrawConTextVisible")

                            ' Matching labels that lack this XData are skipped, and the scan goes
                            ' on to the next entity.
                            If Not AppDataBuff Is Nothing Then
                                isVisible = ReadVisibilityXDataFromDisplayText(tempMT, InternalName)
                                Exit Do

                            End If
                        End If

                    End If
                Loop


            Catch
            End Try
        End Using
        Return isVisible
    End Function

    ''' <summary>
    ''' Overload that opens and commits its own transaction. Unlike the overload above, it does not
    ''' check the label's back-reference, and it falls back to a per-property DBText when the line
    ''' has no combined label handle.
    ''' </summary>
    Public Function IsPropertyVisible(ByVal Conline As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal InternalName As String) As Boolean
        Dim isVisible As Boolean = False
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                If IsRefEditMode(acDocument) Then
                    isVisible = IsPropertyVisibleRefEdit(Conline, InternalName, acTrans)
                Else
                    Dim handle As String = GetDisplayTextHandle(Conline)
                    ' An empty combined handle means each property has its own DBText. That text's
                    ' Visible flag is then the answer.
                    If handle <> "" Then
                        Dim effedtTextID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                        effedtTextID = GetObjectIDFromHandle(handle)
                        If Not effedtTextID.IsNull And Not effedtTextID.IsErased Then
                            Dim tempMT As Autodesk.AutoCAD.DatabaseServices.MText = acTrans.GetObject(effedtTextID, OpenMode.ForRead)
                            isVisible = ReadVisibilityXDataFromDisplayText(tempMT, InternalName)
                            tempMT.Dispose()
                        End If
                    Else
                        handle = GetDisplayTextHandle(Conline, InternalName)
                        Dim effedtTextID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                        effedtTextID = GetObjectIDFromHandle(handle)
                        If Not effedtTextID.IsNull And Not effedtTextID.IsErased Then
                            Dim tempdBtxt As Autodesk.AutoCAD.DatabaseServices.DBText = acTrans.GetObject(effedtTextID, OpenMode.ForRead)
                            isVisible = tempdBtxt.Visible
                            tempdBtxt.Dispose()
                        End If
                    End If
                End If
                ' Only reads were made, so committing only ends the transaction. An exception
                ' aborts it, and the method returns False.
                acTrans.Commit()
            Catch
                acTrans.Abort()
            End Try

        End Using


        Return isVisible
    End Function
    ''' <summary>
    ''' True when the line's label is an MText whose stored line handle equals this line's handle.
    ''' No per-property XData is consulted.
    ''' </summary>
    Public Function DisplayTextExist_old(ByVal Conline As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal InternalName As String) As Boolean

        Dim isPropertyDisplayed As Boolean = False
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim handle As String = GetDisplayTextHandle(Conline)
                Dim effedtTextID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                effedtTextID = GetObjectIDFromHandle(handle)

                If Not effedtTextID.IsNull And Not effedtTextID.IsErased Then

                    Dim dummMT As Autodesk.AutoCAD.DatabaseServices.DBObject
                    dummMT = acTrans.GetObject(effedtTextID, OpenMode.ForRead)

                    ' A label that is not MText, for example a DBText, leaves the result False.
                    If TypeOf dummMT Is MText Then
                        Dim tempMT As Autodesk.AutoCAD.DatabaseServices.MText = dummMT
                        Dim bIsExplodedConn As Boolean = IsExplodedCon(tempMT, Conline, acTrans)
                        Dim MTCheck As String = GetLineHandleOfDisplayText(tempMT)
                        If MTCheck = Conline.Handle.Value.ToString Then
                            isPropertyDisplayed = True
                        End If

                        tempMT.Dispose()
                    End If
                End If
                acTrans.Commit()
            Catch
                acTrans.Abort()
            End Try

        End Using
        Return isPropertyDisplayed
    End Function
    ''' <summary>
    ''' Goes further than DisplayTextExist_old. The label's "HyDrawConTextVisible" XData must hold
    ''' XML whose first document node has a child element named exactly InternalName. Missing XData,
    ''' an empty string or malformed XML gives False.
    ''' </summary>
    Public Function DisplayTextExist(ByVal Conline As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal InternalName As String) As Boolean
        Dim isPropertyDisplayed As Boolean = False

        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()

            Try
                Dim handle As String = GetDisplayTextHandle(Conline)
                Dim effedtTextID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                effedtTextID = GetObjectIDFromHandle(handle)

                If Not effedtTextID.IsNull And Not effedtTextID.IsErased Then

                    Dim dummMT As Autodesk.AutoCAD.DatabaseServices.DBObject
                    dummMT = acTrans.GetObject(effedtTextID, OpenMode.ForRead)

                    If TypeOf dummMT Is MText Then
                        Dim tempMT As Autodesk.AutoCAD.DatabaseServices.MText = dummMT

                        Dim bIsExplodedConn As Boolean = IsExplodedCon(tempMT, Conline, acTrans)
                        Dim MTCheck As String = GetLineHandleOfDisplayText(tempMT)
                        If MTCheck = Conline.Handle.Value.ToString Then
                            'Added For PropertyDisplay under proper property.
                            Dim AppDataBuff As ResultBuffer = tempMT.GetXDataForApplication("HyDrawConTextVisible")

                            ' Returning inside the Using block skips Commit. Disposing the
                            ' transaction then ends it, which loses nothing here because only
                            ' reads were made.
                            If AppDataBuff Is Nothing Then
                                Return False
                            Else
                                Dim strInternalName As String = GetStrFromBuffer(AppDataBuff)
                                If strInternalName <> String.Empty Then
                                    Dim xdoc As New System.Xml.XmlDocument
                                    Try

                                        xdoc.LoadXml(strInternalName)
                                    Catch ex As System.Exception
                                        Return False
                                    End Try
                                    ' ChildNodes.Item(0) is the first document node. If the XML
                                    ' begins with a declaration, that node has no children and the
                                    ' result stays False.
                                    If xdoc.ChildNodes.Count > 0 Then
                                        Dim xmlnode As System.Xml.XmlNode = Nothing
                                        For n As Integer = 0 To xdoc.ChildNodes.Item(0).ChildNodes.Count - 1

                                            ' The name test is case-sensitive. With XML
                                            ' "<P><Flow/><Pressure/></P>", InternalName "Flow"
                                            ' gives True, but "flow" gives False.
                                            If InternalName.Equals(xdoc.ChildNodes.Item(0).ChildNodes.Item(n).Name) Then
                                                isPropertyDisplayed = True
                                                Exit For
                                            End If
                                        Next

                                    End If
                                    xdoc = Nothing
                                End If

                            End If
                        End If

                        tempMT.Dispose()
                    End If
                End If
                acTrans.Commit()
            Catch
                acTrans.Abort()
            End Try

        End Using
        Return isPropertyDisplayed
    End Function

    ''' <summary>
    ''' Moves the whole XRecord payload from one line to another inside the caller's transaction, so
    ''' the copy is kept only if that transaction commits.
    ''' </summary>
    Public Sub CopyProperties(ByVal acTrans As Transaction, ByVal FromLine As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal ToLine As Autodesk.AutoCAD.DatabaseServices.Polyline)

        Dim ResBuffer As ResultBuffer = GetXRecordData(acTrans, FromLine)
        AddXRecordData(acTrans, ToLine, ResBuffer)

    End Sub
    ''' <summary>
    ''' Public entry point for the IsValidConnection check on any entity.
    ''' </summary>
    Public Function IsValidConnectionLine(ByVal oEntity As Entity) As Boolean

        Return IsValidConnection(oEntity)

    End Function

    ''' <summary>
    ''' Public entry point for the IsValidConnectionPropText check on a label entity.
    ''' </summary>
    Public Function IsValidConnectionDisplayText(ByVal oEntity As Entity) As Boolean

        Return IsValidConnectionPropText(oEntity)
    End Function

    ''' <summary>
    ''' Maps a localized display name to "Pipe", "Tube" or "Hose". The literals "Tubo" and
    ''' "Tubazioni" are also accepted for Tube and Hose. All comparisons are exact and
    ''' case-sensitive, and any other name comes back unchanged, so "Manifold" returns "Manifold".
    ''' </summary>
    Private Function GetConnectionTypeInternalName(ByVal DisplayName As String) As String
        If DisplayName = oResManager.GetString("Pipe") Then
            Return "Pipe"
        ElseIf DisplayName = oResManager.GetString("Tube") Or DisplayName = "Tubo" Then
            Return "Tube"
        ElseIf DisplayName = oResManager.GetString("Hose") Or DisplayName = "Tubazioni" Then
            Return "Hose"
        Else
            Return DisplayName
        End If

    End Function


    ''' <summary>
    ''' Rebuilds a line's stored data and labels after its pipe, tube or hose type changes. A
    ''' failure is passed on, as in ChangePhysicalConnectionPropertiesCopy; the caller's transaction
    ''' is not aborted here, so writes made before it stay unless the caller aborts.
    ''' </summary>
    Public Sub ChangePhysicalConnectionPropertiesForUpdateDrawing(ByVal acTrans As Transaction, ByVal acPline As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal DrgSetting As HyDrawCAD2024_Utility.Settings, ByVal ConnectionType As String, ByVal LineType As String, ByVal Application As String, Optional ByVal ConnectorType As String = "Pressure")
        Dim ObjConData As HyDrawCAD_DataInterface.ConnectionLineData = Nothing
        Try


            ObjConData = New HyDrawCAD_DataInterface.ConnectionLineData
            Dim DisplayUnit As HyDrawSystem.Utilities.EnumUnitType
            Dim Connectionname As String

            ' A missing DrgSetting falls back to the cached settings. The document is read only if
            ' that cache is also Nothing.
            If DrgSetting Is Nothing Then
                If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
                DrgSetting = ObjSettingsutility
            End If


            DisplayUnit = DrgSetting.DrawingUnit
            Connectionname = GetConnectionTypeInternalName(LineType)

            Dim ConPropXMLData As String = String.Empty
            ' Aliases are replaced before the internal-name lookup, ignoring case. For example,
            ' "pilot" becomes "Control" and "Tank" becomes "Reservoir"; other names pass through
            ' as given.
            If ConnectionType.ToUpperInvariant = "PILOT" Then
                ConnectionType = "Control"
            ElseIf ConnectionType.ToUpperInvariant = "TANK" Then
                ConnectionType = "Reservoir"
            End If
            Dim ConnectionInternalname As String = ObjConData.GetConnectionInternalName(ConnectionType)

            ' The text of every display property currently recorded on the line is erased first,
            ' so no label of the old type survives the change.
            Dim oDisplayProperties As HyDrawSystem.DisplayProperties = ReadDisplayProperties(acPline)
            If oDisplayProperties IsNot Nothing Then

                If oDisplayProperties.Count > 0 Then
                    For Each oDisplayprop As DisplayPropertySpec In oDisplayProperties
                        EraseDisplayText(acPline, oDisplayprop.InternalName, "")
                    Next
                End If
            End If

            Dim cnconnection As New HyDrawSystem.Connection
            Dim oProperties As New HyDrawSystem.Properties
            Dim ExcludeProperties As New HyDrawSystem.Properties
            Dim iConnectionTypeID As Integer = ObjConData.GetConnectionTypeID(ConnectionInternalname)
            Dim iLineTypeID As Integer = ObjConData.GetLineTypeID(Connectionname)
            ' The ItemID is read before the new record is written below, so the XML builder
            ' receives the value the line had before the change.
            Dim strItemID As String = GetPropValue(acTrans, acPline, "ItemID", "InternalProperties")
            Dim strXMLData As String = GetXmlStringForUpdateDrawing(ConnectionType, ConnectionInternalname, Application, oProperties, ExcludeProperties, DrgSetting.DrawingUnit, cnconnection, ConnectorType, LineType, strItemID)
            cnconnection = Nothing
            ' The rebuilt XML is wrapped in a result buffer under the "VESTHyDraw" application
            ' name and stored as the line's XRecord data.
            Dim oConnectorData As ResultBuffer = GetBufferFromString(strXMLData, "VESTHyDraw")
            AddXRecordData(acTrans, acPline, oConnectorData)


            Dim TextSize As Double = DrgSetting.DisplayTextSize
            If ObjSymProp Is Nothing Then ObjSymProp = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjHyDrawUnits)
            Dim objInsert As HyDrawCAD_InsertSymbol.SymbolProperty = ObjSymProp


            ' The display properties for the new line type are fetched before
            ' SaveDisplayProperties records them on the line.
            Dim TextNotinAttList As DataTable = ObjConData.GetConnectionDisplayPropertiesPhysicalConnectionChanged(Connectionname)


            SaveDisplayProperties(acPline, Connectionname, ObjConData)

            'Change the connection model property after change connection type.
            cnconnection = New HyDrawSystem.Connection
            ' The connection model is re-read from the freshly written data, so label refreshes
            ' below show values for the new type.
            ReadConnectionModelProperties(acTrans, acPline, cnconnection)
            Dim lblHandle As String = String.Empty

            If TextNotinAttList IsNot Nothing Then
                If TextNotinAttList.Rows.Count > 0 Then

                    ' Column 1 of each row holds a property's internal name, and the line's label
                    ' handle is looked up again on each pass.
                    For nR As Integer = 0 To TextNotinAttList.Rows.Count - 1
                        lblHandle = GetDisplayTextHandle(acPline)
                        Dim ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId = GetObjectIDFromHandle(lblHandle)
                        Dim bVisible As Boolean = False
                        If Not ObjID.IsNull AndAlso Not ObjID.IsErased Then
                            Dim tempMT As Autodesk.AutoCAD.DatabaseServices.MText = acTrans.GetObject(ObjID, OpenMode.ForRead)

                            bVisible = ReadVisibilityXDataFromDisplayText(tempMT, CType(TextNotinAttList.Rows(nR).Item(1), String))
                        End If
                        ' With no live label, a new one is added, offset by TextSize times (row +
                        ' 1); a text size of 2.5 gives 2.5, 5.0 and 7.5 for rows 0 to 2. bVisible
                        ' is set only when a label exists, so every label added here is passed
                        ' False.
                        If ObjID.IsNull OrElse ObjID.IsErased Then
                            AddConnectionDisplayProperties(acPline.ObjectId, CType(TextNotinAttList.Rows(nR).Item(1), String), TextSize * (nR + 1), Nothing, bVisible, "", False, ObjConData)
                        Else
                            ' An existing label is refreshed from the connection model read above
                            ' instead of being recreated.
                            UpdateDisplayPropertyValue(cnconnection, acPline.ObjectId)
                        End If
                    Next
                End If
            End If
            ObjConData.Dispose()
            ObjConData = Nothing

        Catch ex As System.Exception
            ' On failure the data object is still disposed, and Throw rethrows the original
            ' exception with its stack trace.
            If ObjConData IsNot Nothing Then ObjConData.Dispose()
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Both lines are changed in the caller's transaction. If the first change throws, the matching
    ''' line is not touched and the exception reaches the caller.
    ''' </summary>
    Public Sub ChangePhysicalConnectionProperties(ByVal acTrans As Transaction, ByVal acPline As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal DrgSetting As HyDrawCAD2024_Utility.Settings, ByVal ConnectionType As String, ByVal LineType As String, ByVal Application As String)
        ChangePhysicalConnectionPropertiesCopy(acTrans, acPline, DrgSetting, ConnectionType, LineType, Application)
        'Update the matching connection line as well
        Dim oHyDrawLine As Autodesk.AutoCAD.DatabaseServices.Polyline = FindMatchingHandle(acPline.ObjectId)
        If oHyDrawLine.ObjectId.IsNull = False Then
            ChangePhysicalConnectionPropertiesCopy(acTrans, oHyDrawLine, DrgSetting, ConnectionType, LineType, Application)
            HyDrawCAD_ObjectsManager.HyDrawObjectsManager.UpdateActiveHyDrawSystem(oHyDrawLine.ObjectId, Nothing, Nothing)
        End If
    End Sub
End Class
