' These ConnectionProperties members keep a connection polyline's properties as XML in Xrecords
' under its extension dictionary, and keep its MText display labels in step with them.
' ChangePhysicalConnectionPropertiesCopy reads the line's current model data and uses
' ValidateConnectionProperties and PropertiesValid to ask before values would be dropped. It then
' blanks each label through EraseDisplayText, which calls EraseOtherDisplayText for the paired
' label, and rewrites the record. AddConnectionProperties and
' AddUpdatedDrawingConnectionProperties write the record for new or refreshed lines. The readers
' parse the "DisplayProperty" Xrecord. The class shares acDocument and the lazily created
' oResManager and ObjSymProp.
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports HyDrawCAD_CommonFunction.CommonFunctions
Imports System.Math
Imports System.Enum
Imports System.Collections.ObjectModel
Imports System.Xml
Imports System.Object
Imports System.Data.OleDb
Imports System.Text
Imports System
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_DataInterface.ModelProperties
Imports HyDrawSystem
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_DataInterface
Imports HyDrawCAD_JumpingReferance
Imports HyDrawCAD_DesignNote

Partial Public Class ConnectionProperties


    ''' <summary>
    ''' Replaces the property record of an existing line when its line type changes. The caller's
    ''' transaction is used for the record, while the label edits open their own transactions.
    ''' ItemID and ConnectorType are read back from the old record and written into the new one, so
    ''' the line keeps its identity across the change.
    ''' </summary>
    Public Sub ChangePhysicalConnectionPropertiesCopy(ByVal acTrans As Transaction, ByVal acPline As Polyline, ByVal DrgSetting As Settings, ByVal ConnectionType As String, _
                                ByVal LineType As String, ByVal Application As String)

        Dim objProp As HyDrawCAD_DataInterface.ConnectionLineData
        ' The resource manager is created on first use, because its message text is needed for the
        ' confirmation prompt below.
        If oResManager Is Nothing Then
            oResManager = GetResManagerObject()
        End If
        Try

            Dim LineInternalName As String = GetConnectionTypeInternalName(LineType)
            'if Line type is Pressure Line or return line or Drain line or control line/Pilot line then get proprty value from connection Line data table.
            objProp = New HyDrawCAD_DataInterface.ConnectionLineData
            Dim DrawingUnit As HyDrawSystem.Utilities.EnumUnitType = DrgSetting.DrawingUnit

            Dim ConnectionInternalName As String = String.Empty
            ' The comparison ignores case, so "Pilot" or "pilot" becomes "Control" and "tank"
            ' becomes "Reservoir" before the internal name is looked up.
            If ConnectionType.ToUpperInvariant() = "PILOT" Then 'Changed to control if pilot is selected by user
                ConnectionType = "Control"
            ElseIf ConnectionType.ToUpperInvariant() = "TANK" Then
                ConnectionType = "Reservoir"
            End If
            ConnectionInternalName = objProp.GetConnectionInternalName(ConnectionType)

            Dim modalHydrwCon As New HyDrawSystem.Connection
            ' The line's current model and design data are loaded into modalHydrwCon so they can
            ' be compared with the property sets of the new line type.
            ReadConnectionModelProperties(acTrans, acPline, modalHydrwCon)

            ' Both property sets are fetched for the new line type in the drawing's unit, and the
            ' same sets are later written into the record.
            Dim ModelProperty As HyDrawSystem.Properties = objProp.GetConnectionModelPropertiesForPhysicalConnectionChanged(DrawingUnit, LineInternalName)
            Dim DesignProperty As HyDrawSystem.Properties = objProp.GetConnectionDesignPropertiesForPhysicalConnectionChanged(DrawingUnit, LineInternalName)
            '============================================================================================
            'Check all old connection properties are available or not in new changed connection. If available then
            'allow to change the changed Pline.
            '=============================================================================================

            If ValidateConnectionProperties(modalHydrwCon, ModelProperty, DesignProperty) = True Then
                ' The prompt appears only when ValidateConnectionProperties reports that some old
                ' property holding a value has no place in the new sets. If nothing would be lost,
                ' the change goes ahead silently.
                Dim Confirm As MsgBoxResult = MsgBox(oResManager.GetString("AllYourConnectionPropertiesWillBeLostDoYouWishToContinue"), MsgBoxStyle.YesNo)
                ' Answering No leaves the line's record and label values as they were.
                If Confirm = vbNo Then
                    objProp.Dispose()
                    objProp = Nothing
                    Exit Sub
                End If
            End If
            ' Every existing label entry is cleared before the record is replaced, so that no
            ' label shows a value from the old line type.
            Dim DispProp As HyDrawSystem.DisplayProperties = ReadDisplayProperties(acPline)
            If Not DispProp Is Nothing Then
                If DispProp.Count > 0 Then
                    For Each D As HyDrawSystem.DisplayPropertySpec In DispProp
                        EraseDisplayText(acPline, D.InternalName, "")
                    Next
                End If
            End If
            '===========================================================================================
            'Get ConnectionTypeID and LineTypeID for Changing connectionLinePropertiesPIDConnection.
            Dim conTypeID As Integer = objProp.GetConnectionTypeID(ConnectionInternalName)
            Dim LnTypeID As Integer = objProp.GetLineTypeID(LineInternalName)


            ' These two values are taken from the record that is about to be overwritten. Reading
            ' them after AddXRecordData would return the new values instead.
            Dim strItemIDPir As String = GetPropValue(acTrans, acPline, "ItemID", "InternalProperties")
            Dim strConnectorTypePir As String = GetPropValue(acTrans, acPline, "ConnectorType", "InternalProperties")

            ' The new record carries the mapped connection type, so "Control" or "Reservoir" is
            ' stored and not "Pilot" or "Tank".
            Dim obuff As String = GetXmlString(ConnectionType, ConnectionInternalName, Application, ModelProperty, DesignProperty, DrgSetting.DrawingUnit, LineType, strItemIDPir, strConnectorTypePir)

            Dim rb As ResultBuffer = GetBufferFromString(obuff, "VESTHyDraw")

            '============================================================================================

            AddXRecordData(acTrans, acPline, rb)

            Dim DisplayTextSize As Double = DrgSetting.DisplayTextSize

            ' The symbol helper is built once from the shared document and utilities, then reused
            ' by later calls.
            If ObjSymProp Is Nothing Then
                ObjSymProp = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objcutility, ObjSettingsutility, _
                                                                     ObjHyDrawUnits)
            End If
            Dim Symmanager As HyDrawCAD_InsertSymbol.SymbolProperty = ObjSymProp
            Dim DisplayProps As DataTable = objProp.GetConnectionDisplayPropertiesPhysicalConnectionChanged(LineInternalName)
            ' The display-property definitions of the new line type are saved first. The model
            ' data is then read again, so that modalHydrwCon reflects the record that was just
            ' written.
            SaveDisplayProperties(acPline, LineInternalName, objProp)
            ReadConnectionModelProperties(acTrans, acPline, modalHydrwCon)
            ' Column 1 of each row holds the display property name. Each name gets an empty label
            ' entry whose visibility comes from the symbol settings.
            For Cnt As Integer = 0 To DisplayProps.Rows.Count - 1
                Dim blnDispVisibility As Boolean
                blnDispVisibility = Symmanager.CheckConnectionDisplayPropertyVisiblity(DisplayProps.Rows(Cnt).Item(1))
                AddBlankDisplayText(acPline, DisplayProps.Rows(Cnt).Item(1).ToString, blnDispVisibility)
            Next Cnt
            modalHydrwCon = Nothing
            objProp.Dispose()
            objProp = Nothing
        Catch ex As Exception
            ' Errors are passed on unchanged to the caller, which owns acTrans and decides whether
            ' to abort it.
            Throw
        End Try
    End Sub
#Region "Reading/Writing Display Property"

    ''' <summary>
    ''' This function is used to Erase DisplayText
    ''' </summary>
    ''' <param name="Conline"></param>
    ''' <remarks></remarks>
    Public Sub EraseDisplayText(ByVal Conline As Polyline, ByVal InternalName As String, ByVal oValue As String)
        ' A separate transaction is used, so any failure here is swallowed by the Abort below and
        ' never reaches the caller.
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
            Try
                Dim DisplayTextHandle As String = GetDisplayTextHandle(Conline)
                Dim DisplayTextObjID As ObjectId = GetObjectIDFromHandle(DisplayTextHandle)
                'Check ObjectID it is null or erased, Now this checking is mandatory because 
                'if drawing is converted from lower version to higher version then 
                'at that time Retrive Text Object is erased.
                If Not DisplayTextObjID.IsNull And Not DisplayTextObjID.IsErased Then
                    ' The handle stored on the line may point to an object that is not MText, and
                    ' in that case nothing is changed.
                    Dim AcEntity As DBObject = acTrans.GetObject(DisplayTextObjID, OpenMode.ForRead)
                    If TypeOf AcEntity Is MText Then
                        Dim mtext As MText = CType(AcEntity, MText)
                        IsExplodedCon(mtext, Conline, acTrans)
                        Dim lineHandle = GetLineHandleOfDisplayText(mtext)
                        ' The label keeps its own link back to a line handle, written as the
                        ' decimal handle value. The label is edited only when that link names this
                        ' line, so a label shared with or copied from another line stays
                        ' untouched.
                        If lineHandle = Conline.Handle.Value.ToString Then
                            ' The value for InternalName is blanked, and the label keeps its
                            ' current visibility.
                            UpdateValueXDataInDisplayText(mtext, InternalName, "", acTrans, mtext.Visible)

                            Dim oItemId As String = GetPropValue(acTrans, Conline, "ItemID",
                            "InternalProperties")
                            mtext.UpgradeOpen()
                            ' Once the value is blanked, the label text falls back to the line's
                            ' ItemID. The object is opened for write only for this edit.
                            mtext.Contents = oItemId
                            mtext.DowngradeOpen()
                            ' The paired label, if there is one, is then given the same contents
                            ' and visibility.
                            EraseOtherDisplayText(mtext, Conline)
                        End If
                    End If
                End If
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' This procedure is used to erase other display texts of connection and sync the current display text properties
    ''' </summary>
    ''' <param name="DisplayText"></param>
    ''' <param name="ConLine"></param>
    ''' <remarks></remarks>
    Public Sub EraseOtherDisplayText(ByVal DisplayText As MText, ByVal ConLine As Polyline)
        Dim strOtherDispText As String = String.Empty
        ' Runs in its own transaction, and any failure is aborted and swallowed.
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
            Try
                strOtherDispText = GetOtherDisplayTextHandle(DisplayText)
                Dim oObjID As ObjectId = GetObjectIDFromHandle(strOtherDispText)
                If Not oObjID.IsNull And Not oObjID.IsErased Then
                    Dim acEnt As DBObject = acTrans.GetObject(oObjID, OpenMode.ForRead)
                    If TypeOf acEnt Is MText Then
                        Dim AcDispText As MText = CType(acEnt, MText)
                        Dim lineHandle = GetOtherDisplayTextHandle(AcDispText)
                        ' The two labels must point to each other. The other label is updated only
                        ' when its own link names DisplayText, which guards against stale or
                        ' one-sided links.
                        If lineHandle = DisplayText.Handle.Value.ToString Then
                            AcDispText.UpgradeOpen()
                            ' Contents and visibility are copied from the label that
                            ' EraseDisplayText just changed, so both copies show the same text.
                            AcDispText.Contents = DisplayText.Contents
                            AcDispText.Visible = DisplayText.Visible
                            AcDispText.DowngradeOpen()
                        End If
                        AcDispText.Dispose()
                    End If
                End If
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' This function check validation for connectionProperties. 
    ''' </summary>
    ''' <param name="oHydrwCon"></param>
    ''' <param name="NewModelData"></param>
    ''' <param name="NewDesignData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValidateConnectionProperties(ByVal oHydrwCon As HyDrawSystem.Connection, ByVal NewModelData As HyDrawSystem.Properties, ByVal NewDesignData As HyDrawSystem.Properties) As Boolean

        ' Returns True when changing the line would drop a stored value. Design data is checked
        ' only when model data reports no loss.
        If Me.PropertiesValid(oHydrwCon.ModelData, NewModelData) = True Then
            Return True
        Else
            If Me.PropertiesValid(oHydrwCon.DesignData, NewDesignData) = True Then
                Return True
            Else
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' This function check new connection properties have old properties also.
    ''' </summary>
    ''' <param name="OldProps"></param>
    ''' <param name="NewProps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PropertiesValid(ByVal OldProps As HyDrawSystem.Properties, ByVal NewProps As HyDrawSystem.Properties) As Boolean

        ' Returns True as soon as an old property that is absent from NewProps has a value. For
        ' example, if the old set is {Pressure=100, Note=Nothing} and the new set is {Flow},
        ' Pressure is missing and set, so the result is True. An empty OldProps returns False.
        For Each C As HyDrawSystem.PropertySpec In OldProps
            If NewProps.PropertyExists(C.InternalName) = False Then
                ' A missing property whose value compares equal to Nothing does not count as lost,
                ' and the loop moves on.
                If C.Value = Nothing Then

                Else
                    Return True
                End If
            End If
        Next
        Return False

    End Function


    ''' <summary>
    ''' Used to add properties of connection when Rightclick on connection.
    ''' </summary>
    ''' <param name="acTrans"></param>
    ''' <param name="acPLine"></param>
    ''' <param name="DrgSetting"></param>
    ''' <remarks></remarks>
    Public Sub AddConnectionProperties(ByVal acTrans As Transaction, ByVal acPLine As Polyline, ByVal Application As String, ByVal ConnectionType As String, _
                                       ByVal ConnectionInternalName As String, ByVal DrgSetting As Settings, Optional ByVal ConnectorType As String = "Pressure")
        Try
            ' The record is written without any model or design properties, with an empty line
            ' type and an empty ItemID. Only the connection type, application, unit and connector
            ' type ("Pressure" unless given) are stored.
            Dim obuff As String = GetXmlString(ConnectionType, ConnectionInternalName, Application, Nothing, Nothing, DrgSetting.DrawingUnit, "", "", ConnectorType)
            Dim rb As ResultBuffer = GetBufferFromString(obuff, "VESTHyDraw")
            AddXRecordData(acTrans, acPLine, rb)
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' This Function is used to Add Properties On Connection from Data interface (for Update Information Command).
    ''' </summary>
    ''' <param name="acTrans"></param>
    ''' <param name="acPline"></param>
    ''' <param name="ConnectionType"></param>
    ''' <param name="ConnectionInternalName"></param>
    ''' <param name="DrgSetting"></param>
    ''' <remarks></remarks>
    Public Sub AddUpdatedDrawingConnectionProperties(ByVal acTrans As Transaction, ByVal acPline As Polyline, ByVal Application As String, ByVal ConnectionType As String, _
                                    ByVal ConnectionInternalName As String, ByVal DrgSetting As Settings, Optional ByVal ConnectorType As String = "Pressure")
        Try
            Dim objProp As New HyDrawCAD_DataInterface.ConnectionLineData
            Dim strLibraryName As String = String.Empty
            ' strLibraryName is handed to both lookups and to the display-property lookup. Later
            ' it selects which display-property set is saved.
            Dim ModelProp As HyDrawSystem.Properties = objProp.GetConnectionModelPropertiesTable(ConnectionInternalName, DrgSetting.DrawingUnit, Application, strLibraryName)
            Dim DesignProp As HyDrawSystem.Properties = objProp.GetConnectionDesignPropertiesNew(ConnectionInternalName, DrgSetting.DrawingUnit, Application, strLibraryName)
            Dim ConTypeId As Integer = objProp.GetConnectionTypeID(ConnectionInternalName)
            ' The existing ItemID is carried into the rebuilt record so the line keeps its
            ' identity.
            Dim strItemIDPr = GetPropValue(acTrans, acPline, "ItemID", "InternalProperties")
            Dim obuff As String = GetXmlString(ConnectionType, ConnectionInternalName, Application, ModelProp, DesignProp, _
                                               DrgSetting.DrawingUnit, "", strItemIDPr, ConnectorType)
            Dim rb As ResultBuffer = GetBufferFromString(obuff, "VESTHyDraw")
            AddXRecordData(acTrans, acPline, rb)
            Dim DisplayTextSize As Double = DrgSetting.DisplayTextSize
            ' The line needs at least two vertices. With fewer, GetPoint3dAt throws and the method
            ' ends before any display properties are added.
            Dim StartPoint As Point3d = acPline.GetPoint3dAt(0)
            Dim EndPoint As Point3d = acPline.GetPoint3dAt(1)

            ' The direction comes from the first segment only, vertex 0 to vertex 1. Later
            ' vertices have no effect on it.
            Dim conVect As Vector3d = StartPoint.GetVectorTo(EndPoint).GetNormal
            Dim Distance As Double = StartPoint.DistanceTo(EndPoint)
            Dim DisplayTextStartPoint As Point3d
            DisplayTextStartPoint = StartPoint.TransformBy(Matrix3d.Displacement(conVect.MultiplyBy(DisplayTextSize)))

            ' Example: start (0,0), end (10,0) and text size 2.5 give the direction (1,0,0). The
            ' point moves to (2.5,0), and because the segment is not along Y it drops 3.0 to
            ' (2.5,-3.0,0). A segment along Y is instead shifted +1.25 in X.
            If conVect.IsParallelTo(Vector3d.YAxis) Then
                DisplayTextStartPoint = New Point3d(DisplayTextStartPoint.X + (DisplayTextSize / 2), _
                                                    DisplayTextStartPoint.Y, 0)
            Else
                DisplayTextStartPoint = New Point3d(DisplayTextStartPoint.X, _
                                                    DisplayTextStartPoint.Y - (DisplayTextSize * 1.2), 0)
            End If

            If ObjSymProp Is Nothing Then
                ObjSymProp = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objcutility, ObjSettingsutility, _
                                                                     ObjHyDrawUnits)
            End If
            Dim Symmanager As HyDrawCAD_InsertSymbol.SymbolProperty = ObjSymProp
            Dim DisplayProps As DataTable = objProp.GetConnectionLinkedDisplayPropertiesNew(ConTypeId, Application, strLibraryName)
            ' Each display property gets an offset equal to its position times the text size. With
            ' size 2.5, rows 0, 1 and 2 get 2.5, 5.0 and 7.5.
            For Cnt As Integer = 0 To DisplayProps.Rows.Count - 1
                Dim blnDispVisibility As Boolean
                blnDispVisibility = Symmanager.CheckConnectionDisplayPropertyVisiblity(DisplayProps.Rows(Cnt).Item(1))
                AddConnectionDisplayProperties(acPline.ObjectId, DisplayProps.Rows(Cnt).Item(1), DisplayTextSize * (Cnt + 1), Nothing, blnDispVisibility, "", False, objProp)
            Next Cnt

            ' Hydraulic and Pneumatic lines save the set chosen by library: INTERNAL and HYBRID
            ' libraries pass 4, and any other library passes the connection type. Every other
            ' application passes 5.
            If (Application.Trim().ToUpperInvariant() = oResManager.GetString("Hydraulic").ToUpperInvariant()) Or (Application.ToUpperInvariant() = oResManager.GetString("Pneumatic").ToUpperInvariant()) Then

                If (strLibraryName.Trim().ToUpperInvariant() = "INTERNAL") Or (strLibraryName.Trim().ToUpperInvariant() = "HYBRID") Then
                    SaveDisplayProperties(acPline, 4, objProp)
                Else
                    SaveDisplayProperties(acPline, ConnectionType, objProp)
                End If
            Else
                SaveDisplayProperties(acPline, 5, objProp)


            End If


            objProp.Dispose()
            objProp = Nothing

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' HydrwObject is late-bound, so its Symbol.DisplayProperties member is resolved at run time.
    ''' Each entry read from the shape is appended to that collection, which is not cleared first.
    ''' </summary>
    Sub ReadDisplayProp(ByVal oShape As Object, ByRef HydrwObject As Object)




        Dim HyDisplayProperties As HyDrawSystem.DisplayProperties = ReadDisplayProperties(oShape)
        Dim HyDisplayPropertySpec As HyDrawSystem.DisplayPropertySpec
        For Each HyDisplayPropertySpec In HyDisplayProperties
            HydrwObject.Symbol.DisplayProperties.Add(HyDisplayPropertySpec)

        Next

    End Sub
    ''' <summary>
    ''' Used to read DisplayProperties from AutoCAD PlineXdata which stored as XML string.
    ''' </summary>
    ''' <param name="oEntity"></param>
    ''' <returns></returns>	
    ''' <remarks></remarks>
    Public Function ReadDisplayProperties(ByVal oEntity As Object) As HyDrawSystem.DisplayProperties
        ' Always returns a collection, which is empty when the line has no "DisplayProperty"
        ' record, when the read fails or when the XML does not parse.
        Dim DisplayProperties As New HyDrawSystem.DisplayProperties()
        Dim PlineXdata As ResultBuffer = Nothing
        Dim DisplayStr As String = String.Empty
        Using MyTransaction As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                If oEntity.ExtensionDictionary.IsNull Then
                    PlineXdata = Nothing
                End If
                ' oEntity is late-bound, so ExtensionDictionary is resolved at run time. Any
                ' failure from here on is caught, and PlineXdata keeps the value it had.
                Dim XDict As DBDictionary = MyTransaction.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
                Dim Xrec As Xrecord
                Try
                    If XDict.Contains("DisplayProperty") = True Then
                        Dim Xid As ObjectId = XDict.GetAt("DisplayProperty")

                        Xrec = CType(MyTransaction.GetObject(Xid, OpenMode.ForRead), Xrecord)
                        PlineXdata = Xrec.Data
                    Else
                        ' The transaction is committed before returning early, so it is not left
                        ' open when the key is missing.
                        MyTransaction.Commit()

                        Return DisplayProperties
                    End If
                Catch ex As Exception
                    PlineXdata = Nothing
                End Try
                MyTransaction.Commit()
            Catch ex As Exception
                MyTransaction.Abort()
            End Try
        End Using
        ' The buffer is turned back into the XML text that was stored, and parsing happens after
        ' the transaction has closed.
        DisplayStr = GetStrFromBuffer(PlineXdata)

        If Not DisplayStr = String.Empty Then
            Dim xmldisplay As New XmlDocument
            Try
                xmldisplay.LoadXml(DisplayStr)
            Catch ex As Exception
                Return DisplayProperties
            End Try
            If xmldisplay.ChildNodes.Count > 0 Then


                Dim node As XmlNode = Nothing
                Dim strDisplayName As String
                Dim strDisplayValue As String
                ' The first child of the document is treated as the container. Each of its
                ' children supplies the name from its first attribute and the value from its
                ' second, so the order of the attributes in the stored XML matters.
                For Cnt As Integer = 0 To xmldisplay.ChildNodes.Item(0).ChildNodes.Count - 1
                    strDisplayName = xmldisplay.ChildNodes.Item(0).ChildNodes.Item(Cnt).Attributes(0).InnerText
                    strDisplayValue = xmldisplay.ChildNodes.Item(0).ChildNodes.Item(Cnt).Attributes(1).InnerText
                    Dim blnVisible As Boolean = IsPropertyVisible(oEntity, strDisplayName)
                    ' Visibility is looked up per name on the entity. VB converts True to -1 and
                    ' False to 0 when casting to the DisplayState enum.
                    DisplayProperties.Add(strDisplayName, strDisplayValue, CType(blnVisible, HyDrawSystem.DisplayState))
                Next

            End If
            xmldisplay = Nothing
        End If
        Return DisplayProperties

    End Function
  

    ''' <summary>
    ''' Used only by Copy command
    ''' </summary>
    ''' <param name="oEntity"></param>
    ''' <returns></returns>	
    ''' <remarks></remarks>
    Public Function ReadDisplayPropertiesAsResultBuffer(ByVal oEntity As Object) As ResultBuffer
        ' Returns the raw record data for reuse, or Nothing when the line has no extension
        ' dictionary, no "DisplayProperty" entry, or the read fails.
        Dim PlineXdata As ResultBuffer = Nothing
        Using MyTransaction As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                If oEntity.ExtensionDictionary.IsNull Then
                    PlineXdata = Nothing
                End If
                Dim XDict As DBDictionary = MyTransaction.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
                Dim Xrec As Xrecord
                Try
                    ' GetAt throws when the key is absent. The inner Catch turns that into Nothing
                    ' instead of aborting the transaction.
                    Dim Xid As ObjectId = XDict.GetAt("DisplayProperty")
                    Xrec = CType(MyTransaction.GetObject(Xid, OpenMode.ForRead), Xrecord)
                    PlineXdata = Xrec.Data
                Catch ex As Exception
                    PlineXdata = Nothing
                End Try
                MyTransaction.Commit()
            Catch ex As Exception
                MyTransaction.Abort()
            End Try
        End Using
        Return PlineXdata

    End Function
    ''' <summary>
    ''' Collects the names of the properties linked to the display properties. The names come from
    ''' the second attribute of each grandchild element under the container in the "DisplayProperty"
    ''' XML.
    ''' </summary>
    Public Function GetDisplayPropLinkedProps(ByVal oEntity As Object) As Microsoft.VisualBasic.Collection
        Dim DisplayLinkedProps As New Microsoft.VisualBasic.Collection
        Dim PlineXdata As ResultBuffer = Nothing
        Dim DisplayStr As String = String.Empty
        Using MyTransaction As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                If oEntity.ExtensionDictionary.IsNull Then
                    PlineXdata = Nothing
                End If
                Dim XDict As DBDictionary = MyTransaction.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
                Dim Xrec As Xrecord
                Try
                    Dim Xid As ObjectId = XDict.GetAt("DisplayProperty")
                    Xrec = CType(MyTransaction.GetObject(Xid, OpenMode.ForRead), Xrecord)
                    PlineXdata = Xrec.Data
                Catch ex As Exception
                    PlineXdata = Nothing
                End Try
                MyTransaction.Commit()
            Catch ex As Exception
                MyTransaction.Abort()
            End Try
        End Using
        DisplayStr = GetStrFromBuffer(PlineXdata)
        Dim Linkedprop As String

        If Not DisplayStr = String.Empty Then
            Dim xmldisplay As New XmlDocument
            Try
                xmldisplay.LoadXml(DisplayStr)
            Catch ex As Exception
                Return DisplayLinkedProps
            End Try
            If xmldisplay.ChildNodes.Count > 0 Then

                Dim node As XmlNode = Nothing
                ' Display entries with no child elements add nothing to the result.
                For Cnt As Integer = 0 To xmldisplay.ChildNodes.Item(0).ChildNodes.Count - 1
                    If xmldisplay.ChildNodes.Item(0).ChildNodes.Item(Cnt).ChildNodes.Count > 0 Then
                        For LinkCnt As Integer = 0 To xmldisplay.ChildNodes.Item(0).ChildNodes.Item(Cnt).ChildNodes.Count - 1
                            Linkedprop = xmldisplay.ChildNodes.Item(0).ChildNodes.Item(Cnt).ChildNodes.Item(LinkCnt).Attributes(1).InnerText
                            ' The VB Collection throws if the same key is added twice, so this
                            ' check keeps one entry per name in first-seen order. Two entries that
                            ' both link "Pressure" give a single item.
                            If DisplayLinkedProps.Contains(Linkedprop) = False Then
                                DisplayLinkedProps.Add(Linkedprop, Linkedprop)
                            End If
                        Next
                    End If
                Next

            End If
        End If
        Return DisplayLinkedProps
    End Function

#End Region


End Class
