' Reads and rewrites the XML kept as extended data on display-text MText objects and connection
' polylines, and adjusts the draw order of those texts. The two Update functions follow the same
' path: fetch the visibility xdata, parse it with XmlDocument, change one attribute on the
' matching child element, reformat the XML and write it back. When no child element matches, they
' hand off to AddVisibilityXdataToDisplayText instead. Other helpers link one display text to
' another by handle, read item IDs and display-text attributes from a connection, and push texts
' to the top or bottom of their owner's draw order.
Imports System.Xml.Serialization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.Xml


Partial Public Module PublicFunctions

    'Add/Modify/Delete in Display Text visibility xdata, it won't affect the Insert Symbol xdata
    Public Function UpdateValueXDataInDisplayText(ByVal oEntity As MText, ByVal InternalName As String, ByVal oValue As String, ByVal oTrans As Transaction, Optional ByVal isVisible As Boolean = False) As Boolean
        ' Sets the strValue attribute of the child element named InternalName and returns True, or
        ' adds a new entry when none matches. It returns False when the text has no visibility
        ' xdata, the XML won't parse, or any step throws.
        Dim oResultBuffer As ResultBuffer = Nothing
        Dim xdataString As String = String.Empty
        Dim height As Double = 0
        Dim fValFound As Boolean = False

        Try
            oResultBuffer = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            If oResultBuffer Is Nothing Then
                Return False
            End If

            xdataString = GetStrFromBuffer(oResultBuffer)
            ' An empty xdata string skips every step below, and the function still returns True.
            If xdataString <> String.Empty Then
                Dim xmlDocTag As XmlDocument = New XmlDocument

                Try
                    xmlDocTag.LoadXml(xdataString)

                Catch ex As Exception
                    Return False
                End Try

                If xmlDocTag.ChildNodes.Count > 0 Then
                    Dim Csnode As XmlNode = Nothing
                    ' Height is carried along the scan so a newly added entry can reuse it. For
                    ' the item ID, only the item ID element's Height counts. For any other name,
                    ' the latest non-item-ID element seen counts. Example: children ItemID(2.5),
                    ' Name(3.0) and a missing "Tag" give Tag a height of 3.0, while updating
                    ' ItemID gives 2.5 wherever it sits.
                    For j As Integer = 0 To xmlDocTag.ChildNodes.Item(0).ChildNodes.Count - 1

                        If InternalName.ToUpperInvariant().Equals(strItemIDIntName.ToUpperInvariant()) Then
                            If xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Name.ToUpperInvariant() = strItemIDIntName.ToUpperInvariant() Then
                                height = xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Height").InnerText
                            End If
                        ElseIf xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Name.ToUpperInvariant() <> strItemIDIntName.ToUpperInvariant() Then
                            height = xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Height").InnerText
                        End If

                        ' The height checks ignore case, but this name match is case-sensitive, so
                        ' "itemid" won't update an "ItemID" element and falls through to adding a
                        ' new entry.
                        If InternalName.Equals(xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Name) Then

                            xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Attributes(strValue).InnerText = oValue
                            fValFound = True
                            Exit For
                        End If
                    Next
                End If

                If fValFound = False Then 'add new property here
                    If Not isVisible Then
                        'For Not Visible Property, the initial Visibility value should be true for ItemID
                        If InternalName.ToUpperInvariant().Equals(strItemIDIntName.ToUpperInvariant()) Then
                            isVisible = True
                        End If
                    End If
                    ' This call passes the module-level acDocument without setting it, so that
                    ' field must already point at the drawing that holds oEntity.
                    AddVisibilityXdataToDisplayText(acDocument, oTrans, oEntity, InternalName, oValue, height, isVisible, Nothing)

                Else
                    ' Round-tripping through XDocument yields indented XML without an XML
                    ' declaration before it is stored again.
                    Dim modifiedDocString As String = System.Xml.Linq.XDocument.Parse(xmlDocTag.OuterXml).ToString()

                    Dim resultBuffer = GetBufferFromString(modifiedDocString, DisplayTextVisibilityAppName)

                    ' The caller may have opened the text for read, and writing XData needs write
                    ' access.
                    If oEntity.IsWriteEnabled = False Then
                        oEntity.UpgradeOpen()
                    End If
                    ' A non-empty value turns on the text's background fill. An empty value leaves
                    ' the fill settings unchanged.
                    If oValue <> String.Empty Then
                        oEntity.UseBackgroundColor = True
                        oEntity.BackgroundFill = True
                    End If

                    oEntity.XData = resultBuffer
                End If
            End If
        Catch ex As Exception
            ' This also covers a child element that has no Height attribute, because reading it
            ' throws and the whole update returns False.
            Return False
        End Try
        Return True
    End Function

    Public Function UpdateVisibilityXDataInDisplayText(ByVal oEntity As MText, ByVal InternalName As String, ByVal Visible As Boolean, ByVal acTrans As Transaction) As Boolean
        ' Unlike the value update, this refreshes the shared acDocument from the active document
        ' before ConnectionProperties and the add call use it.
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim oResultBuffer As ResultBuffer = Nothing
        Dim xdataString As String = String.Empty
        Dim height As Double
        Dim fValFound As Boolean = False
        Try
            oResultBuffer = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            If oResultBuffer Is Nothing Then
                Return False
            End If

            xdataString = GetStrFromBuffer(oResultBuffer)
            If xdataString <> String.Empty Then
                Dim xmlDocTag As XmlDocument = New XmlDocument

                Try
                    xmlDocTag.LoadXml(xdataString)

                Catch ex As Exception
                    Return False
                End Try

                If xmlDocTag.ChildNodes.Count > 0 Then
                    Dim Csnode As XmlNode = Nothing
                    For j As Integer = 0 To xmlDocTag.ChildNodes.Item(0).ChildNodes.Count - 1

                        If InternalName.ToUpperInvariant().Equals(strItemIDIntName.ToUpperInvariant()) Then
                            If xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Name.ToUpperInvariant() = strItemIDIntName.ToUpperInvariant() Then
                                height = xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Height").InnerText
                            End If
                        ElseIf xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Name.ToUpperInvariant() <> strItemIDIntName.ToUpperInvariant() Then
                            height = xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Height").InnerText
                        End If

                        If InternalName.Equals(xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Name) Then

                            ' The Boolean is stored through VB's implicit conversion, so the
                            ' attribute text becomes "True" or "False".
                            xmlDocTag.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Visibility").InnerText = Visible
                            fValFound = True
                            Exit For
                        End If
                    Next
                End If

                If fValFound = False Then 'add new property here
                    ' For a property not yet listed, its current value is read from the connection
                    ' line that the text belongs to, so the new entry starts with real content.
                    Dim LineHandle As String = String.Empty
                    Dim oConProp As New ConnectionProperties(acDocument)
                    Dim ObjId As ObjectId = GetObjectIDFromHandle(GetLineHandleOfDisplayText(oEntity))
                    LineHandle = oConProp.GetConnectionDisplayPropertyVal(ObjId, InternalName, Nothing)
                    AddVisibilityXdataToDisplayText(acDocument, acTrans, oEntity, InternalName, LineHandle, height, Visible, Nothing)
                Else
                    Dim modifiedDocString As String = System.Xml.Linq.XDocument.Parse(xmlDocTag.OuterXml).ToString()

                    Dim resultBuffer = GetBufferFromString(modifiedDocString, DisplayTextVisibilityAppName)

                    If oEntity.IsWriteEnabled = False Then
                        oEntity.UpgradeOpen()
                    End If

                    oEntity.XData = resultBuffer
                End If
            End If
        Catch
            Return False
        End Try
        Return True
    End Function

#Region "XDATA functions for Adding old display text parentage in Other DisplayText"
    ''' <summary>
    ''' Stores the handle of another display text on TextEnt under its own registered application
    ''' name, separate from the visibility xdata.
    ''' </summary>
    Public Sub AddXdataForOtherDisplayText(ByVal acDocument As Document, ByVal acTrans As Transaction, ByVal TextEnt As MText, ByVal DisplayTextHandleValue As String)
        Try
            'Define the name of the appilication that defines the xrecord key
            Dim regAppTbl As RegAppTable = acTrans.GetObject(acDocument.Database.RegAppTableId, OpenMode.ForWrite)
            If regAppTbl.Has(strOtherDisplayText) = False Then
                Dim regAppTblRcd As RegAppTableRecord = New RegAppTableRecord()
                regAppTblRcd.Name = strOtherDisplayText
                regAppTbl.Add(regAppTblRcd)
                acTrans.AddNewlyCreatedDBObject(regAppTblRcd, True)
            End If
            regAppTbl.DowngradeOpen()
            'With the name of the app filter defined build and Xdata tv array
            'Build tv array
            Dim rbTypedValue As ResultBuffer = New ResultBuffer()
            rbTypedValue.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, strOtherDisplayText))
            rbTypedValue.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, DisplayTextHandleValue))

            ' Assigning XData replaces only the entries for the application named first in the
            ' buffer, and xdata of other applications on the text stays.
            If TextEnt.IsWriteEnabled = False Then
                TextEnt.UpgradeOpen()
            End If
            'Now with the tv array build and XRecord Value add the Xdata to the object
            TextEnt.XData = rbTypedValue
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' A buffer that holds only the application name clears that application's xdata from the text.
    ''' </summary>
    Public Sub RemoveXdataForOtherDisplayText(ByVal TextEnt As MText)
        Try
            'Build tv array
            Dim rbTypedValue As ResultBuffer = New ResultBuffer()
            rbTypedValue.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, strOtherDisplayText))

            If TextEnt.IsWriteEnabled = False Then
                TextEnt.UpgradeOpen()
            End If
            'Now with the tv array build and XRecord Value add the Xdata to the object
            TextEnt.XData = rbTypedValue
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

    Public Function GetOldDisplayTextHandles(ByVal acEnt As Polyline) As Dictionary(Of String, String)
        Dim DisplayTextEntryChildElems As New Dictionary(Of String, String)
        ' Returns every attribute of the first strDisplayText element in the connection's XML,
        ' keyed by local name. An empty dictionary means no xdata, no such element, or a parse
        ' failure. An exception inside the loop returns the entries gathered so far.
        Try
            Dim varResultBuffer As ResultBuffer = acEnt.GetXDataForApplication(ConXdataAppName)
            If varResultBuffer IsNot Nothing Then
                Dim strVBXdata As String = GetStrFromBuffer(varResultBuffer)
                Dim InternalPropertiesEntryDocument = System.Xml.Linq.XDocument.Parse(strVBXdata)

                Dim childElement As XElement = InternalPropertiesEntryDocument.Descendants(strDisplayText).ElementAtOrDefault(0)

                If childElement Is Nothing Then
                    Return DisplayTextEntryChildElems
                End If

                For Each attribute As XAttribute In childElement.Attributes
                    DisplayTextEntryChildElems.Add(attribute.Name.LocalName, attribute.Value)
                Next
            End If
        Catch
            'might be no xdata found
        End Try
        Return DisplayTextEntryChildElems
    End Function

    'Returns Item ID PropertyValue
    Public Function GetConnectionItemID(ByVal actrans As Transaction, ByVal objID As ObjectId) As String
        ' Opening a non-Polyline id throws here, and the exception reaches the caller because this
        ' function has no handler.
        Dim acEnt As Polyline = actrans.GetObject(objID, OpenMode.ForRead)
        If IsValidConnection(acEnt) Then
            Dim xRecordData As ResultBuffer = GetXRecordData(actrans, acEnt)
            If xRecordData Is Nothing Then
                Return String.Empty
            Else
                Dim xRecordValues As String = GetStrFromBuffer(xRecordData)

                Dim xRecordValuesDoc As New XmlDocument

                Try
                    xRecordValuesDoc.LoadXml(xRecordValues)

                Catch ex As Exception
                    Return String.Empty
                End Try

                ' Searches each strInternalProperties group for the node whose internal-name
                ' attribute equals the item ID name exactly, and returns its value. Every node
                ' visited must carry the strInternalName attribute.
                If xRecordValuesDoc.ChildNodes.Item(0).ChildNodes.Count > 0 Then
                    For j As Integer = 0 To xRecordValuesDoc.ChildNodes.Item(0).ChildNodes.Count - 1

                        If xRecordValuesDoc.ChildNodes.Item(0).ChildNodes(j).Name = strInternalProperties Then
                            For Each node As XmlNode In xRecordValuesDoc.ChildNodes.Item(0).ChildNodes(j).ChildNodes
                                If node.Attributes.GetNamedItem(strInternalName).InnerText = strItemIDIntName Then
                                    Return node.Attributes.GetNamedItem(strValue).InnerText
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Updates Masking for Connection and its text
    ''' </summary>
    ''' <param name="oDocument">Which contains Connection</param>
    ''' <param name="acPline">Connection Polyline</param>
    ''' <param name="MoveToTop">Move to top if true otherwise move to bottom</param>
    ''' <remarks></remarks>
    Public Sub SubUpdateMasking(ByVal oDocument As Document, ByVal acPline As Polyline, ByVal MoveToTop As Boolean)
        ' Runs in its own transaction, so both texts are reordered together or, if anything
        ' throws, not at all.
        Dim actrans As Transaction = oDocument.TransactionManager.StartTransaction
        Using actrans
            Try
                Dim objProp = New ConnectionProperties(acDocument)
                ' The connection's display text is reordered first. Its stored link to the other
                ' display text is then followed so that text gets the same order.
                Dim CurTextHandleVal As String = GetDisplayTextHandle(acPline)
                Dim ObjID As ObjectId = GetObjectIDFromHandle(CurTextHandleVal)
                ' A null or erased id, or an object that is not MText, just skips that text
                ' instead of failing.
                If ObjID.IsNull = False And ObjID.IsErased = False Then
                    Dim CheckEnt As DBObject = actrans.GetObject(ObjID, OpenMode.ForRead)
                    If TypeOf CheckEnt Is MText Then
                        Dim oText As MText = CheckEnt
                        ChangeDrawOrderForMasking(actrans, oText, MoveToTop)
                        CurTextHandleVal = GetOtherDisplayTextHandle(oText)
                        ObjID = GetObjectIDFromHandle(CurTextHandleVal)
                        If ObjID.IsNull = False And ObjID.IsErased = False Then
                            CheckEnt = actrans.GetObject(ObjID, OpenMode.ForRead)
                            If TypeOf CheckEnt Is MText Then
                                Dim oOtherText As MText = CheckEnt
                                ChangeDrawOrderForMasking(actrans, oOtherText, MoveToTop)
                            End If
                        End If
                    End If
                End If

                actrans.Commit()

            Catch ex As Exception
                ' The exception is swallowed after the abort, so the caller gets no sign that the
                ' draw order was left unchanged.
                actrans.Abort()
            End Try
        End Using
    End Sub

    Public Sub ChangeDrawOrderForMasking(ByVal tr As Transaction, ByVal oText As MText, ByVal MoveToTop As Boolean)
        Dim bt As BlockTableRecord
        Dim map As DrawOrderTable
        Dim ids As ObjectIdCollection
        Try
            ' Draw order is kept per block table record, so the table comes from the space or
            ' block that owns the text.
            bt = TryCast(tr.GetObject(oText.BlockId, OpenMode.ForRead), BlockTableRecord)
            ' Moving the text above or below other objects decides whether its background fill
            ' covers overlapping geometry or sits under it.
            map = TryCast(tr.GetObject(bt.DrawOrderTableId, OpenMode.ForWrite), DrawOrderTable)
            ids = New ObjectIdCollection()
            ids.Add(oText.ObjectId)
            If MoveToTop Then
                map.MoveToTop(ids)
            Else
                map.MoveToBottom(ids)
            End If
            ' Failures here are rethrown, so SubUpdateMasking can abort its transaction.
            map.DowngradeOpen()
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Module
