' Shared helpers for an AutoCAD add-in that create layers, split packed RGB integers, look up unit
' display names, and keep XML links stored as binary xdata between connection polylines and their
' MText display texts. A connection polyline carries xdata under ConXdataAppName holding a
' HyDrawConnection element, and the attributes of its DisplayText child map property names to
' MText handle strings. Each display-text MText carries xdata under DisplayTextAppName whose
' DisplayText element has a LineHandle attribute pointing back to the polyline. The writers
' register the app name in the RegAppTable before assigning XData. The updaters read existing
' xdata through GetStrFromBuffer, parse and edit the XML, then write it back through
' GetBufferFromString. All of them run inside a transaction the caller owns and swallow their own
' exceptions.
Imports System.Runtime.InteropServices
Imports Acd = Autodesk.AutoCAD.DatabaseServices
Imports Acg = Autodesk.AutoCAD.Geometry
Imports Aco = Autodesk.AutoCAD.ApplicationServices
Imports HyDrawCAD2024_Utility
Imports VestLocalization
Partial Public Module PublicFunctions
#Region "Class Variables"
    'strRootElement conatins the root node name of the xml for connection text
    'strDisplayText contains the node name of display texts of the connection

#End Region

#Region "Constants"
    ''' <summary>
    ''' Registered app name for the XML xdata on connection polylines; AddXdataToConnection writes
    ''' it and every handle reader and updater below looks it up.
    ''' </summary>
    Public Const ConXdataAppName As String = "VESTHyDraw"
    Public Const ConnDotAppName As String = "HyDrawConDot"
    ''' <summary>
    ''' Registered app name for the back-reference xdata written on display-text MText entities by
    ''' AddXdataToDisplayText and UpdateDisplayTextXDataForPropVal.
    ''' </summary>
    Public Const DisplayTextAppName As String = "HyDrawConText"
    Public Const DisplayTextVisibilityAppName As String = "HyDrawConTextVisible"
    Public Const DisplayTextModifiedAppName As String = "DisplayTextModified"
    Public Const OtherDisplayTextAppName As String = "HyDrawOtherConText"
    Public Const SymbolPortBlockName As String = "PORT"
    Public Const BalloonXdataAppName As String = "HyDrawBalloon"
    Public Const strItemIDTag As String = "ITEM#"
    Public Const strItemIDIntName As String = "ItemID"
    Public Const strModelData As String = "ModelData"
    Public Const strDesignData As String = "DesignData"
    Public Const strLinkedData As String = "LinkedData"
    Public Const strDispProp As String = "DisplayProperty"
    Public Const strInternalProperties As String = "InternalProperties"
    Public Const strAccessories As String = "Accessories"
    Public Const strAccessoryID As String = "AccessoryID"
    Public Const strInternalName As String = "InternalName"
    Public Const strDisplayName As String = "DisplayName"
    Public Const strSortKey As String = "SortKey"
    Public Const strDisplayInDrawing As String = "DisplayInDrawing"
    Public Const strValue As String = "Value"
    Public Const strDataType As String = "DataType"
    Public Const strUnitCategory As String = "UnitCategory"
    ''' <summary>
    ''' Name of the root element of connection XML; AddDisplayTextHandle looks for it when it must
    ''' attach a new DisplayText child.
    ''' </summary>
    Private Const strRootElement As String = "HyDrawConnection"
    ''' <summary>
    ''' Used twice: as the child element of connection XML that holds property-to-handle attributes,
    ''' and as the root element of the XML on a display text.
    ''' </summary>
    Private Const strDisplayText As String = "DisplayText"
    Private Const strOtherDisplayText As String = "OtherDisplayText"
    ''' <summary>
    ''' Attribute on a display text's DisplayText element that holds the owning polyline's handle as
    ''' a decimal string.
    ''' </summary>
    Private Const strLineHandle As String = "LineHandle"
    Public Const EnvDisplayTextAppName As String = "HyDrawEnvText"
    Private Const strEnvelopeHandle As String = "EnvelopeHandle"
    Public Const ErrorDotAppName As String = "HyDrawNetListErrorDot"
#End Region

#Region "Variable Declaration"
    ''' <summary>
    ''' GetUnit and GetUnitForInsertSymbol pass this field to New HyDrawUnits when the caller
    ''' supplies no units object, so it must be set before those calls. Several methods here take a
    ''' parameter with the same name, which hides this field inside them.
    ''' </summary>
    Dim acDocument As Aco.Document
    Public ErasedJumping As Acd.Entity
    Public polylineobjectid As Acd.ObjectId
    Public ScaleFactor As Double
#End Region

    ''' <summary>
    ''' The empty body is never run: the DllImport attribute binds the call to the native
    ''' acedPostCommandPrompt export of accore.dll, which redisplays the command-line prompt.
    ''' </summary>
    <DllImport("accore.dll", EntryPoint:="acedPostCommandPrompt")>
    Public Sub acedPostCommandPrompt()
    End Sub

#Region "Check point is already becoming point or not"
    Public StartPoint As Boolean = False
#End Region
    ''' <summary>
    ''' Public and writable, so any caller may change the 0.1 default for every other user of the
    ''' module.
    ''' </summary>
    Public oJoinTolerance As Double = 0.1
    ''' <summary>
    ''' Resolves a handle string against the database of the active document, not necessarily the
    ''' database of oTrans. The string is parsed as a decimal number with CLng, which matches the
    ''' Handle.Value.ToString() form stored in xdata. A non-numeric string throws before the Try and
    ''' reaches the caller.
    ''' </summary>
    Function GetEntityFromHandle(oTrans As Acd.Transaction, EntityHandleValue As String) As Acd.Entity
        Dim oEnt As Acd.Entity
        Dim oID As Acd.ObjectId
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim xid As Integer
        ' Passing False means an unknown handle is not created; it gives a null ObjectId,
        ' GetObject then throws, and the function returns Nothing. The same happens when the
        ' object is not an Entity.
        oID = acDoc.Database.GetObjectId(False, New Acd.Handle(CLng(EntityHandleValue)), xid)
        Try
            oEnt = CType(oTrans.GetObject(oID, Acd.OpenMode.ForRead), Acd.Entity)

            Return oEnt
        Catch ex As Exception

        Finally

        End Try

        Return Nothing
    End Function

#Region "Function to check whether the Given layer exisit or not,if not exisit then create a Layer"
    ''' <summary>
    ''' Uses its own transaction rather than a caller's. The early Exit Sub leaves without Commit,
    ''' and the Finally disposes the transaction, which ends it uncommitted.
    ''' </summary>
    Public Sub CheckLayerExist(ByVal acDocument As Aco.Document, ByVal LayerName As String, ByVal oLayerColor As String, ByVal LayerWeight As String)
        Dim acTransMain As Acd.Transaction = acDocument.Database.TransactionManager.StartTransaction()
        Try
            ' The comparison is case-insensitive, so "port_sym" and "Defpoints" are skipped as
            ' well.
            If LayerName.ToUpperInvariant() = "PORT_SYM" Or LayerName.ToUpperInvariant() = "DEFPOINTS" Then 'Don,t create these layers here
                Exit Sub
            End If
            Dim Layer As Boolean = False
            Dim acLyrTblRcd As Acd.LayerTableRecord
            Dim acLyrTbl As Acd.LayerTable
            acLyrTbl = acTransMain.GetObject(acDocument.Database.LayerTableId, Acd.OpenMode.ForRead)
            ' Linear scan with a case-sensitive comparison. A name that differs only in case from
            ' an existing layer counts as missing, the later Add fails, and the Catch aborts the
            ' transaction.
            For Each acObjID As Acd.ObjectId In acLyrTbl
                acLyrTblRcd = acTransMain.GetObject(acObjID, Acd.OpenMode.ForRead)
                If acLyrTblRcd.Name = LayerName Then
                    Layer = True
                    Exit For
                End If
            Next
            If Not Layer Then
                acLyrTbl.UpgradeOpen()
                acLyrTblRcd = New Acd.LayerTableRecord
                acLyrTblRcd.Name = LayerName
                Dim cldColorTemp As Autodesk.AutoCAD.Colors.Color
                ' "BYLAYER" takes the drawing's current entity colour (Cecolor). Any other string
                ' is converted implicitly to the Integer parameter of GetRGB, so it must hold a
                ' decimal packed colour. For example, "255" gives red 255, green 0, blue 0.
                If oLayerColor = "BYLAYER" Then
                    cldColorTemp = acDocument.Database.Cecolor
                Else
                    Dim ByteRed As Byte = CType(GetRGB(oLayerColor, 1), Byte)
                    Dim ByteGreen As Byte = CType(GetRGB(oLayerColor, 2), Byte)
                    Dim ByteBlue As Byte = CType(GetRGB(oLayerColor, 3), Byte)
                    cldColorTemp = Autodesk.AutoCAD.Colors.Color.FromRgb(ByteRed, ByteGreen, ByteBlue)
                End If
                acLyrTblRcd.Color = cldColorTemp
                If LayerWeight = "BYLAYER" Then
                    acLyrTblRcd.LineWeight = Acd.LineWeight.ByLayer
                Else
                    ' The string converts through the enum's underlying integer, so it must be
                    ' numeric hundredths of a millimetre. For example, "25" becomes LineWeight025,
                    ' while a name such as "LineWeight025" fails and aborts the transaction.
                    acLyrTblRcd.LineWeight = CType(LayerWeight, Acd.LineWeight)
                End If
                acLyrTbl.Add(acLyrTblRcd)
                ' The new record must be registered with the transaction after Add, or it would
                ' not be committed into the database.
                acTransMain.AddNewlyCreatedDBObject(acLyrTblRcd, True)
            End If
            acTransMain.Commit()
        Catch ex As Exception
            ' Any failure, including a bad colour or weight string, undoes the whole layer
            ' creation, so no half-configured layer remains.
            acTransMain.Abort()
        Finally
            acTransMain.Dispose()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Component 1 is the lowest byte, 2 the middle byte and 3 the high byte. For example, RGBVal
    ''' 1193046 (hex 123456) gives 86 for Num 1, 1193046 \ 256 = 4660 And 255 = 52 for Num 2, and
    ''' 1193046 \ 65536 = 18 for Num 3. ByRef is only used to read the values.
    ''' </summary>
    Public Function GetRGB(ByRef RGBVal As Integer, ByRef Num As Short) As Integer
        ' Return the number for the specified
        ' component of a 24-bit RGB value.
        If Num > 0 And Num < 4 And RGBVal > -1 And RGBVal < 16777216 Then
            Return CType(RGBVal \ (Math.Pow(256, Num - 1)) And 255, Integer)

        Else
            ' Values of 16777216 and above are reduced by 16777216 per call until they fall in
            ' range. For example, 16777472 becomes 256, whose component 2 is 1. A negative value,
            ' or Num outside 1 to 3, never passes the test, so callers must keep Num in 1 to 3 and
            ' RGBVal non-negative.
            Return GetRGB((RGBVal - 16777216), Num)
        End If
    End Function

#Region "GetUnit"
    ''' <summary>
    ''' Purpose of this Function is to get Primary and Alternate Unit
    ''' </summary>
    ''' <param name="CategoryID"></param>
    ''' <param name="IsPrimaryUnit"></param>
    ''' <param name="UnitType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUnit(CategoryID As Integer, ByVal IsPrimaryUnit As Boolean, _
                            UnitType As HyDrawSystem.Utilities.EnumUnitType, _
                            Optional objHyDrawUnits As HyDrawUnits = Nothing) As String

        ' A CategoryID of zero or below means no unit category, and an empty string is returned
        ' without building a HyDrawUnits object.
        If CategoryID > 0 Then

            If objHyDrawUnits Is Nothing Then
                ' Passing a prebuilt objHyDrawUnits avoids constructing one from the module-level
                ' acDocument on every call.
                objHyDrawUnits = New HyDrawUnits(acDocument)
            End If

            With objHyDrawUnits
                Dim oUnitCategory As HyDrawUnits.UnitCategory = .Categories.UnitCategory(CategoryID)
                If oUnitCategory Is Nothing Then
                    Return String.Empty
                End If
                Dim strPrimaryInternName As String, strAlterInternName As String
                Dim strPrimaryDisplayName As String = String.Empty, strAlterDisplayName As String = String.Empty
                ' Only Imperial selects the imperial pair; every other EnumUnitType value falls
                ' through to the metric pair.
                If UnitType = HyDrawSystem.Utilities.EnumUnitType.Imperial Then
                    strPrimaryInternName = oUnitCategory.PrimaryUnitImperial
                    strAlterInternName = oUnitCategory.AlternateUnitImperial
                Else
                    strPrimaryInternName = oUnitCategory.PrimaryUnitMetric
                    strAlterInternName = oUnitCategory.AlternateUnitMetric
                End If

                ' Both lookups share one Try. If the primary lookup throws, the alternate is never
                ' tried and both names stay empty. If only the alternate lookup throws, the
                ' primary name is kept.
                Try
                    strPrimaryDisplayName = oUnitCategory.UnitByInternalName(strPrimaryInternName).DisplayName
                    strAlterDisplayName = oUnitCategory.UnitByInternalName(strAlterInternName).DisplayName
                Catch

                End Try

                If IsPrimaryUnit Then
                    Return strPrimaryDisplayName
                Else
                    Return strAlterDisplayName
                End If
            End With
        Else
            Return String.Empty
        End If

    End Function
#End Region

#Region "GetUnitForInsertSymbol"
    ''' <summary>
    ''' Same lookup as GetUnit, but it also returns the chosen unit's internal name through the
    ''' ByRef InternalName. It skips the alternate lookup when the category defines no alternate
    ''' unit.
    ''' </summary>
    Public Function GetUnitForInsertSymbol( _
                            CategoryID As Integer, _
                            ByRef InternalName As String, _
                            ByVal IsPrimaryUnit As Boolean, _
                            UnitType As HyDrawSystem.Utilities.EnumUnitType, _
                            Optional oHyDrawUnits As HyDrawUnits = Nothing) As String

        If CategoryID > 0 Then

            If oHyDrawUnits Is Nothing Then
                oHyDrawUnits = New HyDrawUnits(acDocument)
            End If

            With oHyDrawUnits
                Dim oUnitCategory As HyDrawUnits.UnitCategory = .Categories.UnitCategory(CategoryID)
                If Not oUnitCategory Is Nothing Then

                    Dim strPrimaryInternName As String, strAlterInternName As String
                    Dim strPrimaryDisplayName As String = String.Empty, strAlterDisplayName As String = String.Empty
                    If UnitType = HyDrawSystem.Utilities.EnumUnitType.Imperial Then
                        strPrimaryInternName = oUnitCategory.PrimaryUnitImperial
                        strAlterInternName = oUnitCategory.AlternateUnitImperial
                    Else
                        strPrimaryInternName = oUnitCategory.PrimaryUnitMetric
                        strAlterInternName = oUnitCategory.AlternateUnitMetric
                    End If

                    Try
                        strPrimaryDisplayName = oUnitCategory.UnitByInternalName(strPrimaryInternName).DisplayName
                        ' An empty alternate internal name leaves strAlterDisplayName empty
                        ' instead of entering a lookup that could discard the primary result.
                        If strAlterInternName <> "" Then
                            strAlterDisplayName = oUnitCategory.UnitByInternalName(strAlterInternName).DisplayName
                        End If
                    Catch

                    End Try

                    If IsPrimaryUnit Then
                        ' InternalName is set even when the display-name lookup failed, so callers
                        ' can receive a non-empty internal name with an empty display name.
                        InternalName = strPrimaryInternName
                        Return strPrimaryDisplayName
                    Else
                        InternalName = strAlterInternName
                        Return strAlterDisplayName
                    End If
                End If
            End With
        End If

        ' Reached when CategoryID is zero or below, or when the category does not exist; the ByRef
        ' output is cleared so a stale caller value is not left behind.
        InternalName = String.Empty
        Return String.Empty

    End Function
#End Region

#Region "AddXdataToDisplayText_DisplayText"
    ''' <summary>
    ''' Purpose of this method is to Add Xdata from Connection for displayText
    ''' </summary>
    ''' <param name="acDocument"></param>
    ''' <param name="acTrans"></param>
    ''' <param name="TextEnt"></param>
    ''' <param name="conLine"></param>
    ''' <remarks></remarks>
    Public Sub AddXdataToDisplayText(ByVal acDocument As Aco.Document, ByVal acTrans As Acd.Transaction, ByVal TextEnt As Acd.MText, ByVal conLine As Acd.Polyline)
        ' Writes the back-reference from a display text to its connection: the MText gets xdata
        ' whose DisplayText element stores the polyline handle. This is the reverse of the
        ' property-to-handle attributes kept on the polyline.
        Try
            Dim RegTable As Acd.RegAppTable
            Dim RegTabRecord As Acd.RegAppTableRecord
            'Getting the Registered Application Table
            RegTable = CType(acTrans.GetObject(acDocument.Database.RegAppTableId, Acd.OpenMode.ForWrite), Acd.RegAppTable)
            ''Adding registered Name of the XDATA THAT WAS DEFINED ABOVE TO THE TABLE.
            If Not RegTable.Has(DisplayTextAppName) Then
                RegTabRecord = New Acd.RegAppTableRecord
                RegTabRecord.Name = DisplayTextAppName
                RegTable.Add(RegTabRecord)
                acTrans.AddNewlyCreatedDBObject(RegTabRecord, True)
            End If
            RegTable.DowngradeOpen()
            ' Stored as the decimal handle value, the same form GetEntityFromHandle parses back
            ' with CLng.
            Dim strDispTextId As String = conLine.Handle.Value.ToString()

            If IsRefEditMode(acDocument) = True Then
                ' Save original handle so that this text can be
                ' identified to the original object rather than the one inside the block
                strDispTextId = oEntOriginalHandle(conLine)
            End If


            ' The resulting XML is a single element, e.g. <DisplayText LineHandle="1234" />.
            Dim xDoc As XDocument = New XDocument()
            Dim rootNode As XElement = New XElement(strDisplayText)
            rootNode.Add(New XAttribute(strLineHandle, strDispTextId))
            xDoc.Add(rootNode)

            Dim str As String = xDoc.ToString()
            Dim rb As New Acd.ResultBuffer()
            ' The buffer holds the app name first and then one binary chunk containing the UTF-8
            ' bytes of the XML text.
            rb.Add(New Acd.TypedValue(CInt(Acd.DxfCode.ExtendedDataRegAppName), DisplayTextAppName))
            Dim utf8 As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
            rb.Add(New Acd.TypedValue(CInt(Acd.DxfCode.ExtendedDataBinaryChunk), utf8.GetBytes(str)))
            ' The text may arrive opened for read; it is upgraded here and left write-open for the
            ' rest of the caller's transaction.
            If Not TextEnt.IsWriteEnabled Then
                TextEnt.UpgradeOpen()
            End If
            ' Assigning XData that names this app replaces only this app's xdata on the entity.
            ' Any failure above is swallowed, leaving the text without a link.
            TextEnt.XData = rb

        Catch ex As Exception

        End Try


    End Sub
#End Region

#Region "Add Xdata"
    ''' <summary>
    ''' To add XDATA to HyDrawconnecton Line
    ''' </summary>
    ''' <param name="acDocument">Current Drawing</param>
    ''' <param name="acTrans">Transaction of the Current Drawing</param>
    ''' <param name="acPLine">Connection(Polyline) to which Xdata should be added </param>
    ''' <remarks></remarks>
    Friend Sub AddXdataToConnection(ByVal acDocument As Aco.Document, ByVal acTrans As Acd.Transaction, ByVal acPLine As Acd.Polyline)
        ' Builds the initial connection XML
        ' <HyDrawConnection><AppVersion>R1</AppVersion><DisplayText /></HyDrawConnection>, whose
        ' empty DisplayText element later methods fill with attributes. Unlike the display-text
        ' writers, it neither downgrades the RegAppTable nor upgrades the polyline, so acPLine
        ' must already be open for write.
        Try

            Dim RegTable As Acd.RegAppTable
            Dim RegTabRecord As Acd.RegAppTableRecord
            'Getting the Registered Application Table
            RegTable = CType(acTrans.GetObject(acDocument.Database.RegAppTableId, Acd.OpenMode.ForWrite), Acd.RegAppTable)
            ''Adding registered Name of the XDATA THAT WAS DEFINED ABOVE TO THE TABLE.
            If Not RegTable.Has(ConXdataAppName) Then
                RegTabRecord = New Acd.RegAppTableRecord
                RegTabRecord.Name = ConXdataAppName
                RegTable.Add(RegTabRecord)
                acTrans.AddNewlyCreatedDBObject(RegTabRecord, True)
            End If

            Dim xDoc As XDocument = New XDocument()
            Dim rootNode As XElement = New XElement(strRootElement)
            Dim featureDeatils As XElement = New XElement("AppVersion", "R1")
            rootNode.Add(featureDeatils)

            featureDeatils = Nothing

            featureDeatils = New XElement(strDisplayText)
            rootNode.Add(featureDeatils)

            featureDeatils = Nothing

            xDoc.Add(rootNode)

            Dim str As String = xDoc.ToString()
            Dim rb As New Acd.ResultBuffer()
            rb.Add(New Acd.TypedValue(CInt(Acd.DxfCode.ExtendedDataRegAppName), ConXdataAppName))
            Dim utf8 As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
            rb.Add(New Acd.TypedValue(CInt(Acd.DxfCode.ExtendedDataBinaryChunk), utf8.GetBytes(str)))
            ' This replaces the whole connection xdata, so calling it on an existing connection
            ' discards any display-text handles already stored.
            acPLine.XData = rb


        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Update Properties To Display Text"
    ''' <summary>
    ''' To add XDATA to HyDrawconnecton Line
    ''' </summary>
    ''' <param name="acDocument">Current Drawing</param>
    ''' <param name="acTrans">Transaction of the Current Drawing</param>
    ''' <param name="TextEnt">Display Text To Update Xdata</param>
    ''' <param name="LineHandleValue">LineHandle to which Display Text need to be added</param>
    ''' <remarks></remarks>
    Public Sub UpdateDisplayTextXDataForPropVal(ByVal acDocument As Aco.Document, ByVal acTrans As Acd.Transaction, ByVal TextEnt As Acd.MText, ByVal LineHandleValue As String)
        ' Same XML and xdata as AddXdataToDisplayText, but the polyline handle is supplied as a
        ' string and no reference-edit substitution is done. This lets the link point at any
        ' connection handle the caller chooses.
        Try
            Dim RegTable As Acd.RegAppTable
            Dim RegTabRecord As Acd.RegAppTableRecord
            'Getting the Registered Application Table
            RegTable = CType(acTrans.GetObject(acDocument.Database.RegAppTableId, Acd.OpenMode.ForWrite), Acd.RegAppTable)
            ''Adding registered Name of the XDATA THAT WAS DEFINED ABOVE TO THE TABLE.
            If Not RegTable.Has(DisplayTextAppName) Then
                RegTabRecord = New Acd.RegAppTableRecord
                RegTabRecord.Name = DisplayTextAppName
                RegTable.Add(RegTabRecord)
                acTrans.AddNewlyCreatedDBObject(RegTabRecord, True)
            End If
            RegTable.DowngradeOpen()

            Dim xDoc As XDocument = New XDocument()
            Dim rootNode As XElement = New XElement(strDisplayText)
            rootNode.Add(New XAttribute(strLineHandle, LineHandleValue))
            xDoc.Add(rootNode)

            Dim str As String = xDoc.ToString()
            Dim rb As New Acd.ResultBuffer()
            rb.Add(New Acd.TypedValue(CInt(Acd.DxfCode.ExtendedDataRegAppName), DisplayTextAppName))
            Dim utf8 As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
            rb.Add(New Acd.TypedValue(CInt(Acd.DxfCode.ExtendedDataBinaryChunk), utf8.GetBytes(str)))

            If Not TextEnt.IsWriteEnabled Then
                TextEnt.UpgradeOpen()
            End If
            TextEnt.XData = rb


        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "ReplaceOldTextHandlesInLine"
    ''' <summary>
    ''' Replace Connection Display Handles in Line
    ''' </summary>
    ''' <param name="ConLine">Polyline(Connection) to be updated</param>
    ''' <param name="OldAndNewTextHandles">Dictionary containing OldHandle as key and NewHandle as Value Pair</param>
    ''' <remarks></remarks>
    Friend Sub ReplaceOldTextHandlesInLine(ByVal ConLine As Acd.Polyline, ByVal OldAndNewTextHandles As Dictionary(Of String, String))
        ' Remaps stored display-text handles after texts are replaced, e.g. when copied. Attribute
        ' names stay the same and only values found as dictionary keys change; with {"500":
        ' "612"}, Text="500" becomes Text="612" and other attributes are untouched.
        Try
            Dim ResultBuffer As Acd.ResultBuffer = ConLine.GetXDataForApplication(ConXdataAppName)
            ' A polyline with no connection xdata is left unchanged.
            If Not ResultBuffer Is Nothing Then
                'Should Add New Node to the existing Xdata
                Dim strXDataStr As String = GetStrFromBuffer(ResultBuffer)
                'Convert string to XDocument
                Dim xDoc As XDocument = XDocument.Parse(strXDataStr)
                ' In Visual Basic, (0) on a query result maps to ElementAtOrDefault, so a missing
                ' DisplayText element yields Nothing rather than an exception, which the next
                ' check relies on.
                Dim rootNode As XElement = xDoc.Descendants(strDisplayText)(0)
                If Not rootNode Is Nothing Then
                    'Contains atleast one Display text- update it
                    For Each iAttrib As XAttribute In rootNode.Attributes()
                        If OldAndNewTextHandles.ContainsKey(iAttrib.Value) Then
                            iAttrib.Value = OldAndNewTextHandles.Item(iAttrib.Value)
                        End If
                    Next

                    strXDataStr = xDoc.ToString()
                    'Create ResultBuffer
                    Dim rb As Acd.ResultBuffer = GetBufferFromString(strXDataStr, ConXdataAppName)
                    'Update Xdata
                    If ConLine.IsWriteEnabled Then
                        ConLine.XData = rb
                    Else
                        ConLine.UpgradeOpen()
                        ConLine.XData = rb
                        ConLine.DowngradeOpen()
                    End If
                End If
            End If
        Catch
        End Try
    End Sub
#End Region

#Region "Adding Display Text Handles"
    ''' <summary>
    ''' To add Display TextHandle to Connection
    ''' </summary>
    ''' <param name="ConLine">Polyline(Connection) to be updated</param>
    ''' <param name="InternalNames">Collection contains all the Display Text Proerty Internal Names</param>
    ''' <param name="TextHanldeValues">CollectionContains all the TextHandle Values</param>
    ''' <remarks></remarks>
    Friend Sub AddDisplayTextHandlesToLine(ByVal ConLine As Acd.Polyline, ByVal InternalNames As Collection, ByVal TextHanldeValues As Collection)
        ' InternalNames and TextHanldeValues are parallel 1-based Collections. The loop runs over
        ' TextHanldeValues.Count, so InternalNames needs at least that many items. Names become
        ' XML attribute names, so a name that is not a valid XML name throws, and nothing is
        ' written.
        Try
            Dim ResultBuffer As Acd.ResultBuffer = ConLine.GetXDataForApplication(ConXdataAppName)
            If Not ResultBuffer Is Nothing Then
                'Should Add New Node to the existing Xdata
                Dim strXDataStr As String = GetStrFromBuffer(ResultBuffer)
                'Convert Xdata string to XDocument
                Dim xDoc As XDocument = XDocument.Parse(strXDataStr)
                Dim rootNode As XElement = xDoc.Descendants(strDisplayText)(0)
                ' If the DisplayText child is missing, it is recreated under the document root so
                ' the handles still have a home.
                If rootNode Is Nothing Then
                    rootNode = New XElement(strDisplayText)
                    xDoc.Root.Add(rootNode)
                End If
                Dim node As XAttribute
                For i As Integer = 1 To TextHanldeValues.Count 'Collection starts from 1
                    'Check the is there is an node already(If Already contains Display Text for that property)
                    node = rootNode.Attributes(CStr(InternalNames(i)))(0)
                    If node Is Nothing Then
                        'Not Availabel-Add a new One
                        rootNode.Add(New XAttribute(CStr(InternalNames(i)), TextHanldeValues(i)))
                    Else
                        'Already contains Display tEXT CONNECTION- HENCE update it with TextHanldeValues
                        node.Value = CStr(TextHanldeValues(i))
                    End If
                    node = Nothing
                Next

                strXDataStr = xDoc.ToString()
                'Create ResultBuffer
                Dim rb As Acd.ResultBuffer = GetBufferFromString(strXDataStr, ConXdataAppName)
                'Update Xdata
                If ConLine.IsWriteEnabled Then
                    ConLine.XData = rb
                Else
                    ConLine.UpgradeOpen()
                    ConLine.XData = rb
                    ConLine.DowngradeOpen()
                End If
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Stores a single handle under the fixed attribute name "Text", creating the DisplayText
    ''' element or the attribute as needed.
    ''' </summary>
    Public Sub AddDisplayTextHandle(ByVal ConLine As Acd.Polyline, ByVal TextHanldeValue As String)
        'New node name 
        Dim propName As String = "Text"
        Try

            Dim ResultBuffer As Acd.ResultBuffer = ConLine.GetXDataForApplication(ConXdataAppName)
            If Not ResultBuffer Is Nothing Then
                'Should Add New Node to the existing Xdata
                Dim strXDataStr As String = GetStrFromBuffer(ResultBuffer)
                'Convert Xdata string to XDocument
                Dim xDoc As XDocument = XDocument.Parse(strXDataStr)
                Dim rootNode As XElement = xDoc.Descendants(strDisplayText)(0)
                If rootNode Is Nothing Then
                    'Create new node for Display Text- If no Display Text is avaible
                    rootNode = New XElement(strDisplayText)
                    rootNode.Add(New XAttribute(propName, TextHanldeValue))
                    'Add to the Main Xdata
                    Dim node As XElement = xDoc.Descendants(strRootElement)(0)
                    node.Add(rootNode)
                Else
                    Dim node As XAttribute = rootNode.Attributes(propName)(0)
                    If node Is Nothing Then
                        rootNode.Add(New XAttribute(propName, TextHanldeValue))
                    Else
                        ' An existing Text attribute is overwritten, so a connection keeps at most
                        ' one handle under "Text".
                        node.Value = TextHanldeValue
                    End If
                End If
                strXDataStr = xDoc.ToString()
                'Create ResultBuffer
                Dim rb As Acd.ResultBuffer = GetBufferFromString(strXDataStr, ConXdataAppName)
                'Update Xdata
                If ConLine.IsWriteEnabled Then
                    ConLine.XData = rb
                Else
                    ConLine.UpgradeOpen()
                    ConLine.XData = rb
                    ConLine.DowngradeOpen()
                End If


            End If
        Catch
        End Try
    End Sub
#End Region

#Region "GetDisplayTextCount"
    ''' <summary>
    ''' Get Displaty Text Count from Connection
    ''' </summary>
    ''' <param name="acEnt">Polyline- Connection</param>
    ''' <param name="ExcludePropName">Property to Exclude While finding Count
    ''' -- (Each Display Text Property comes as New Xdata and 
    ''' <example>Disp Text count should be exluding Text-Property</example></param>
    ''' <returns>Count of Display Text in Xdata</returns>
    ''' <remarks></remarks>
    Friend Function GetDisplayTextCount(acEnt As Acd.Polyline, ExcludePropName As String) As Integer
        ' Counts the attributes of DisplayText, minus one when ExcludePropName is present. For
        ' example, Text="500" Flow="612" with "Text" excluded gives 1. With no xdata or unparsable
        ' XML the function ends without a Return and Visual Basic returns the Integer default 0.
        Try

            Dim rBuff As Acd.ResultBuffer = acEnt.GetXDataForApplication(ConXdataAppName)
            If Not rBuff Is Nothing Then
                'Get the main XData String
                Dim strXDataStr As String = GetStrFromBuffer(rBuff)
                Dim xDoc As XDocument = XDocument.Parse(strXDataStr)
                Dim rootNode As XElement = xDoc.Descendants(strDisplayText)(0)
                If rootNode Is Nothing Then
                    'No Display Text Is Available
                    Return 0
                Else
                    'Get the attribute with exludeProp name- If that is available exclude that Name from count 
                    '(If Text - Propert is not The COnnection Should have Display Text so the count exclude the TexT Notation)
                    Dim attrib As XAttribute = rootNode.Attributes(ExcludePropName)(0)
                    If attrib Is Nothing Then
                        Return rootNode.Attributes().Count()
                    Else
                        Return rootNode.Attributes().Count() - 1
                    End If

                End If

            End If
        Catch
        End Try

    End Function
#End Region

#Region "Get Display Text Handles"
    ''' <summary>
    ''' Returns every attribute value of the DisplayText element as a string, in document order,
    ''' with the attribute names dropped. The result is an empty Collection when there is no xdata,
    ''' no DisplayText element, or the XML fails to parse.
    ''' </summary>
    Public Function GetDisplayTextHandles(acEnt As Acd.Polyline) As Collection
        Dim DispTextCollection As Collection = New Collection

        Try

            Dim rBuff As Acd.ResultBuffer = acEnt.GetXDataForApplication(ConXdataAppName)
            If Not rBuff Is Nothing Then
                'Get the main XData String
                Dim strXDataStr As String = GetStrFromBuffer(rBuff)
                Dim xDoc As XDocument = XDocument.Parse(strXDataStr)
                Dim rootNode As XElement = xDoc.Descendants(strDisplayText)(0)
                If rootNode Is Nothing Then
                    'No Display Text Is Available
                    Return DispTextCollection
                Else

                    Dim DispText As XAttribute
                    For Each DispText In rootNode.Attributes
                        DispTextCollection.Add(DispText.Value)

                    Next

                End If

            End If
        Catch
        End Try
        Return DispTextCollection
    End Function
#End Region

#Region "Get Display Text &Other Display Text Handle Values"
    ''' <summary>
    ''' Unlike the single-argument overload, the first item is the MText entity itself, opened for
    ''' read in acTrans and usable only while that transaction is alive. It is optionally followed
    ''' by the other display text's handle string, so there are at most two items of mixed types.
    ''' </summary>
    Public Function GetDisplayTextHandles(ByVal acEnt As Acd.Polyline, ByVal acTrans As Acd.Transaction) As Collection
        Dim DispTextCollection As Collection = New Collection
        Try
            Dim strDispTextValue As String = GetDisplayTextHandle(acEnt)
            Dim strOtherDispTextValue As String
            If strDispTextValue <> "" Then
                ' If the handle resolves to something other than MText, the cast throws and an
                ' empty Collection is returned.
                Dim DisplayText As Acd.MText = CType(acTrans.GetObject(GetObjectIDFromHandle(strDispTextValue), Acd.OpenMode.ForRead), Acd.MText)
                strOtherDispTextValue = GetOtherDisplayTextHandle(DisplayText)
                DispTextCollection.Add(DisplayText)
                If strOtherDispTextValue <> "" Then

                    DispTextCollection.Add(strOtherDispTextValue)
                End If
            End If


        Catch
        End Try

        Return DispTextCollection

    End Function
#End Region

End Module
