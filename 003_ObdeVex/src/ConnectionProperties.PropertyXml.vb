' Builds and reads the XML property document that is stored with connection polylines in an
' AutoCAD drawing. The two builders each produce a <Connection> root with three sections
' (InternalProperties, ModelData and DesignData), filled from the caller's arguments, from catalog
' property collections, and from values already held on a HyDrawSystem.Connection. Text values are
' passed through ReplaceSpecialCharatersInXmlString. ReadData works in the other direction: inside
' one transaction it fills a Connection from a polyline, taking display visibility, the design
' note, symbol fields and net info from the entity's extension dictionary and XData. GetPropValue
' and GetPropValueFromInternalName find a single Value attribute in such a document by section
' name and InternalName.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Xml
Imports System.Text.RegularExpressions
Imports HyDrawSystem
Imports HyDrawSystem.Utilities
Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_CommonFunction
Imports HyDrawCAD_DataInterface
Imports HyDrawCAD_JumpingReferance
Partial Public Class ConnectionProperties

#Region " Common Variable Definitions "
#End Region

    ''' <summary>
    ''' Builds the full connection XML for a given connection. Its body matches GetXmlString line
    ''' for line, so the same inputs give the same output. Here ConnectorType is a required fourth
    ''' parameter, while GetXmlString takes it last and defaults it to "Pressure", so calls by
    ''' position cannot be moved between the two. oHydrwCon is dereferenced in both property loops
    ''' and must be set whenever oCompData or DesignProps has items. DesignProps is passed ByRef but
    ''' is never reassigned in this body.
    ''' </summary>
    Public Function GetXmlStringForUpdateDrawing(ByVal ConnectionType As String, ByVal InternalName As String, ByVal Application As String, ByVal oCompData As HyDrawSystem.Properties, ByRef DesignProps As HyDrawSystem.Properties, ByVal UnitType As Utilities.EnumUnitType, ByVal oHydrwCon As HyDrawSystem.Connection, ByVal ConnectorType As String, Optional ByVal LineType As String = "", Optional ByVal ItemID As String = "") As String

        ' Resets the class-level displayPropCol to a fresh collection on every call; nothing else
        ' in this method reads or fills it.
        displayPropCol = New Properties

        Dim objProperty As PropertySpec


        ' The connector-type internal name comes from LineType, not from the ConnectorType
        ' argument, and is written as the last InternalProperties row.
        Dim StrConnectorTypeInternalName As String = GetConnectionTypeInternalName(LineType)

        ' The document is built by repeated string concatenation, so each append allocates a new
        ' string. Attributes are written as name = "value"; XML allows whitespace around the
        ' equals sign.
        Dim sXml As String = "<Connection>"

        'Adding InternalProperties 
        sXml = sXml & "<InternalProperties>"

        'Adding InternalName in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "InternalName" & """"
        sXml = sXml & " DisplayName = """ & "Internal Name" & """"
        ' Values are escaped so that quotes or angle brackets in the input cannot end the
        ' attribute early; an InternalName of a"b is written as a&quot;b.
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(InternalName) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding ConnectorType in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ConnectionType" & """"
        ' The display name is the localized resource text for the key "Connector", while the
        ' stored InternalName is "ConnectionType".
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("Connector") & """"
        ' The "ConnectionType" row holds LineType, not the ConnectionType parameter; ReadData
        ' later copies this row into Symbol.PhysicalConnection.
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(LineType) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"


        'Adding Connection in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "Connection" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("Connection") & """"
        ' The ConnectionType parameter is stored under the name "Connection"; ReadData copies it
        ' back into Symbol.SymbolType.
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(ConnectionType) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding ConnectorType in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ConnectorType" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("ConnectorType") & """"
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(ConnectorType) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding Component Group in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ComponentGroup" & """"
        sXml = sXml & " DisplayName = """ & "Component Group" & """"
        ' ComponentGroup is always the literal "Connection", whatever the inputs.
        sXml = sXml & " Value = """ & "Connection" & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding Application in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "Application" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("Application") & """"
        sXml = sXml & " Value = """ & Application & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding ItemID in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ItemID" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("Label") & """"
        ' A Nothing ItemID also takes the Else branch, because VB string comparison treats Nothing
        ' as equal to "". The escape routine therefore never receives Nothing here.
        If ItemID <> "" Then
            sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(ItemID) & """"
        Else
            sXml = sXml & " Value = """ & String.Empty & """"
        End If
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding Version in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "Version" & """"
        sXml = sXml & " DisplayName = """ & "Version" & """"
        ' Version is a constant written on every call and does not depend on any argument.
        sXml = sXml & " Value = """ & "2018" & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding Connection Type Internal name in the Xml String

        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ConnectorTypeInternalName" & """"
        sXml = sXml & " DisplayName = """ & "ConnectorTypeInternalName" & """"
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(StrConnectorTypeInternalName) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"
        ' Both unit-name variables are declared once, outside both loops. Each is written into a
        ' row right after the GetUnitForInsertSymbol call that receives it, and neither is cleared
        ' between rows or sections.
        Dim PrimaryUnitName As String = String.Empty
        Dim AlternateUnitName As String = String.Empty

        sXml = sXml & "</InternalProperties>"

        'Adding Model Data Records 

        sXml = sXml & "<ModelData>"

        ' When oCompData is Nothing, the ModelData section is written as an empty element. The
        ' name test lowercases first, so "ConnectionType" and "CONNECTIONTYPE" are skipped alike;
        ' that name already appears in InternalProperties.
        If Not oCompData Is Nothing Then
            For i As Integer = 0 To oCompData.PropertyCount - 1
                objProperty = oCompData.Item(i)
                'in this line we want to check the connetion type property and don't add it into xml string.
                If Not objProperty.InternalName.ToLowerInvariant = "connectiontype" Then
                    sXml = sXml & "<Property"
                    sXml = sXml & " InternalName = """ & objProperty.InternalName & """"
                    sXml = sXml & " DisplayName = """ & ReplaceSpecialCharatersInXmlString(objProperty.Name) & """"

                    ' A value already on the connection takes priority over the catalog default.
                    ' For example, if the catalog says "10" and oHydrwCon.ModelData holds "12",
                    ' the row gets "12". If the name exists but its item is Nothing, the value is
                    ' written empty.
                    If oHydrwCon.ModelData.PropertyExists(objProperty.InternalName) Then
                        If Not oHydrwCon.ModelData.Item(objProperty.InternalName) Is Nothing Then
                            sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(oHydrwCon.ModelData.Item(objProperty.InternalName).Value) & """"
                        Else
                            sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString("") & """"
                        End If

                    Else

                        ' The catalog property's own value is used only when the connection has no
                        ' entry under this InternalName.
                        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(objProperty.Value) & """"

                    End If
                    sXml = sXml & " SortKey = """ & objProperty.SortKey & """"
                    sXml = sXml & " DataType = """ & objProperty.Datatype & """"
                    sXml = sXml & " UnitCategory = """ & objProperty.UnitCategory & """"
                    ' The same call gives both unit columns: True asks for the primary unit and
                    ' False for the alternate, each for the property's UnitCategory under the
                    ' given UnitType and ObjHyDrawUnits.
                    sXml = sXml & " PrimaryUnit = """ & GetUnitForInsertSymbol(objProperty.UnitCategory, PrimaryUnitName, True, UnitType, ObjHyDrawUnits) & """"
                    sXml = sXml & " PmUnitInternalName = """ & PrimaryUnitName & """"
                    sXml = sXml & " AlternateUnit = """ & GetUnitForInsertSymbol(objProperty.UnitCategory, AlternateUnitName, False, UnitType, ObjHyDrawUnits) & """"
                    sXml = sXml & " AltUnitInternalName = """ & AlternateUnitName & """"
                    sXml = sXml & " DisplayInDrawing = """ & objProperty.Displayable & """"
                    sXml = sXml & "></Property>"
                End If
                ' Clears the reference before the next row; the next iteration assigns it again
                ' anyway.
                objProperty = Nothing

            Next
        End If
        sXml = sXml & "</ModelData>"

        sXml = sXml & "<DesignData>"

        ' Unlike the ModelData loop, every design property is written and none is skipped by name.
        ' When PropertyExists is true, the value is read straight from oHydrwCon.DesignData.Item.
        ' A Nothing DesignProps gives an empty DesignData element.
        If Not DesignProps Is Nothing Then
            For i As Integer = 0 To DesignProps.PropertyCount - 1
                objProperty = DesignProps.Item(i)

                sXml = sXml & "<Property"
                sXml = sXml & " InternalName = """ & objProperty.InternalName & """"
                sXml = sXml & " DisplayName = """ & ReplaceSpecialCharatersInXmlString(objProperty.Name) & """"
                If oHydrwCon.DesignData.PropertyExists(objProperty.InternalName) Then
                    sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(oHydrwCon.DesignData.Item(objProperty.InternalName).Value) & """"
                Else
                    sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(objProperty.Value) & """"
                End If
                sXml = sXml & " SortKey = """ & objProperty.SortKey & """"
                sXml = sXml & " DataType = """ & objProperty.Datatype & """"
                sXml = sXml & " UnitCategory = """ & objProperty.UnitCategory & """"
                sXml = sXml & " PrimaryUnit = """ & GetUnitForInsertSymbol(objProperty.UnitCategory, PrimaryUnitName, True, UnitType, ObjHyDrawUnits) & """"
                sXml = sXml & " PmUnitInternalName = """ & PrimaryUnitName & """"
                sXml = sXml & " AlternateUnit = """ & GetUnitForInsertSymbol(objProperty.UnitCategory, AlternateUnitName, False, UnitType, ObjHyDrawUnits) & """"
                sXml = sXml & " AltUnitInternalName = """ & AlternateUnitName & """"
                sXml = sXml & " DisplayInDrawing = """ & objProperty.Displayable & """"
                sXml = sXml & "></Property>"
                objProperty = Nothing
            Next
        End If
        sXml = sXml & "</DesignData>"

        sXml = sXml & "</Connection>"

        Return sXml

    End Function

    ''' <summary>
    ''' Produces the same XML as GetXmlStringForUpdateDrawing for the same inputs. Here
    ''' ConnectorType is the final optional parameter and defaults to "Pressure", so a caller that
    ''' omits it gets a "ConnectorType" row holding that text. oHydrwCon must be set whenever either
    ''' property collection has items.
    ''' </summary>
    Public Function GetXmlString(ByVal ConnectionType As String, ByVal InternalName As String, ByVal Application As String, ByVal oCompData As HyDrawSystem.Properties, ByRef DesignProps As HyDrawSystem.Properties, ByVal UnitType As Utilities.EnumUnitType, ByVal oHydrwCon As HyDrawSystem.Connection, Optional ByVal LineType As String = "", Optional ByVal ItemID As String = "", Optional ByVal ConnectorType As String = "Pressure") As String

        displayPropCol = New Properties

        Dim objProperty As PropertySpec


        ' As in the update variant, this derives from LineType and ends up in the
        ' ConnectorTypeInternalName row.
        Dim StrConnectorTypeInternalName As String = GetConnectionTypeInternalName(LineType)

        Dim sXml As String = "<Connection>"

        'Adding InternalProperties 
        sXml = sXml & "<InternalProperties>"

        'Adding InternalName in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "InternalName" & """"
        sXml = sXml & " DisplayName = """ & "Internal Name" & """"
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(InternalName) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding ConnectorType in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ConnectionType" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("Connector") & """"
        ' LineType goes under "ConnectionType", and ReadData maps that row to
        ' Symbol.PhysicalConnection.
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(LineType) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"


        'Adding Connection in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "Connection" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("Connection") & """"
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(ConnectionType) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding ConnectorType in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ConnectorType" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("ConnectorType") & """"
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(ConnectorType) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding Component Group in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ComponentGroup" & """"
        sXml = sXml & " DisplayName = """ & "Component Group" & """"
        sXml = sXml & " Value = """ & "Connection" & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding Application in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "Application" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("Application") & """"
        sXml = sXml & " Value = """ & Application & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding ItemID in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ItemID" & """"
        sXml = sXml & " DisplayName = """ & GetResManagerObject.GetString("Label") & """"
        ' Nothing or an empty ItemID writes an empty Value, because the VB comparison treats
        ' Nothing as "".
        If ItemID <> "" Then
            sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(ItemID) & """"
        Else
            sXml = sXml & " Value = """ & String.Empty & """"
        End If
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding Version in the Xml String
        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "Version" & """"
        sXml = sXml & " DisplayName = """ & "Version" & """"
        sXml = sXml & " Value = """ & "2018" & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"

        'Adding Connection Type Internal name in the Xml String

        sXml = sXml & "<Property"
        sXml = sXml & " InternalName = """ & "ConnectorTypeInternalName" & """"
        sXml = sXml & " DisplayName = """ & "ConnectorTypeInternalName" & """"
        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(StrConnectorTypeInternalName) & """"
        sXml = sXml & " SortKey = """ & String.Empty & """"
        sXml = sXml & " DataType = """ & String.Empty & """"
        sXml = sXml & "></Property>"
        ' These variables are shared by every row of ModelData and DesignData and receive each
        ' row's unit names after the matching GetUnitForInsertSymbol call.
        Dim PrimaryUnitName As String = String.Empty
        Dim AlternateUnitName As String = String.Empty

        sXml = sXml & "</InternalProperties>"

        'Adding Model Data Records 

        sXml = sXml & "<ModelData>"

        If Not oCompData Is Nothing Then
            For i As Integer = 0 To oCompData.PropertyCount - 1
                objProperty = oCompData.Item(i)
                'in this line we want to check the connetion type property and don't add it into xml string.
                If Not objProperty.InternalName.ToLowerInvariant = "connectiontype" Then
                    sXml = sXml & "<Property"
                    sXml = sXml & " InternalName = """ & objProperty.InternalName & """"
                    sXml = sXml & " DisplayName = """ & ReplaceSpecialCharatersInXmlString(objProperty.Name) & """"

                    ' The connection's stored value wins over the catalog default. A name that
                    ' exists with a Nothing item is written as an empty value, since escaping ""
                    ' returns "".
                    If oHydrwCon.ModelData.PropertyExists(objProperty.InternalName) Then
                        If Not oHydrwCon.ModelData.Item(objProperty.InternalName) Is Nothing Then
                            sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(oHydrwCon.ModelData.Item(objProperty.InternalName).Value) & """"

                        Else
                            sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString("") & """"
                        End If

                    Else
                        sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(objProperty.Value) & """"

                    End If
                    sXml = sXml & " SortKey = """ & objProperty.SortKey & """"
                    sXml = sXml & " DataType = """ & objProperty.Datatype & """"
                    sXml = sXml & " UnitCategory = """ & objProperty.UnitCategory & """"
                    sXml = sXml & " PrimaryUnit = """ & GetUnitForInsertSymbol(objProperty.UnitCategory, PrimaryUnitName, True, UnitType, ObjHyDrawUnits) & """"
                    sXml = sXml & " PmUnitInternalName = """ & PrimaryUnitName & """"
                    sXml = sXml & " AlternateUnit = """ & GetUnitForInsertSymbol(objProperty.UnitCategory, AlternateUnitName, False, UnitType, ObjHyDrawUnits) & """"
                    sXml = sXml & " AltUnitInternalName = """ & AlternateUnitName & """"
                    sXml = sXml & " DisplayInDrawing = """ & objProperty.Displayable & """"
                    sXml = sXml & "></Property>"
                End If
                objProperty = Nothing

            Next
        End If
        sXml = sXml & "</ModelData>"

        sXml = sXml & "<DesignData>"

        If Not DesignProps Is Nothing Then
            For i As Integer = 0 To DesignProps.PropertyCount - 1
                objProperty = DesignProps.Item(i)

                sXml = sXml & "<Property"
                sXml = sXml & " InternalName = """ & objProperty.InternalName & """"
                sXml = sXml & " DisplayName = """ & ReplaceSpecialCharatersInXmlString(objProperty.Name) & """"
                ' Design values come from oHydrwCon.DesignData when the name exists there;
                ' otherwise the DesignProps default is used.
                If oHydrwCon.DesignData.PropertyExists(objProperty.InternalName) Then
                    sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(oHydrwCon.DesignData.Item(objProperty.InternalName).Value) & """"
                Else
                    sXml = sXml & " Value = """ & ReplaceSpecialCharatersInXmlString(objProperty.Value) & """"
                End If
                sXml = sXml & " SortKey = """ & objProperty.SortKey & """"
                sXml = sXml & " DataType = """ & objProperty.Datatype & """"
                sXml = sXml & " UnitCategory = """ & objProperty.UnitCategory & """"
                sXml = sXml & " PrimaryUnit = """ & GetUnitForInsertSymbol(objProperty.UnitCategory, PrimaryUnitName, True, UnitType, ObjHyDrawUnits) & """"
                sXml = sXml & " PmUnitInternalName = """ & PrimaryUnitName & """"
                sXml = sXml & " AlternateUnit = """ & GetUnitForInsertSymbol(objProperty.UnitCategory, AlternateUnitName, False, UnitType, ObjHyDrawUnits) & """"
                sXml = sXml & " AltUnitInternalName = """ & AlternateUnitName & """"
                sXml = sXml & " DisplayInDrawing = """ & objProperty.Displayable & """"
                sXml = sXml & "></Property>"
                objProperty = Nothing
            Next
        End If
        sXml = sXml & "</DesignData>"

        sXml = sXml & "</Connection>"

        Return sXml

    End Function

    ''' <summary>
    ''' Escapes all five XML special characters. Both quote styles are escaped, so the result can
    ''' sit inside the double-quoted attributes that the builders write. For example, Tom's
    ''' "A&amp;B" becomes Tom&amp;apos;s &amp;quot;A&amp;amp;B&amp;quot;.
    ''' </summary>
    Private Function ReplaceSpecialCharatersInXmlString(ByVal s As String) As String
        ' The ampersand must be replaced first. If it were replaced later, it would also catch the
        ' entities made by the other replacements, so "<" would become "&amp;lt;" instead of
        ' "&lt;". The input must not be Nothing, since Replace is called on it directly.
        s = s.Replace("&", "&amp;")
        s = s.Replace("<", "&lt;")
        s = s.Replace(">", "&gt;")
        s = s.Replace("""", "&quot;")
        s = s.Replace("'", "&apos;")
        Return s
    End Function

    ''' <summary>
    ''' Reports whether an entity sits outside model space, using a short read-only transaction on
    ''' the active document. Model space gives False; any other owning block, such as a paper-space
    ''' layout or a block definition, gives True. If opening or casting fails, the transaction is
    ''' aborted and False is returned, because the flag keeps its default.
    ''' </summary>
    Public Function IsChildEntity(ByVal SymbolId As ObjectId) As Boolean
        Dim acTrans As Transaction
        Dim bIsChildEntity As Boolean
        acTrans = acDocument.TransactionManager.StartTransaction()
        Try
            Dim acEntity As Autodesk.AutoCAD.DatabaseServices.Entity
            acEntity = CType(acTrans.GetObject(SymbolId, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
            ' Both sides are lowercased, so "*MODEL_SPACE" and "*Model_Space" both count as model
            ' space.
            If acEntity.BlockName.ToLowerInvariant.Equals("*Model_Space".ToLowerInvariant) Then
                bIsChildEntity = False
            Else
                bIsChildEntity = True
            End If
            ' The transaction only reads, but committing it ends it normally before Finally
            ' disposes it.
            acTrans.Commit()
        Catch ex As System.Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
        Return bIsChildEntity
    End Function

    ''' <summary>
    ''' Fills a connection object from a polyline inside one transaction. Any exception in the body
    ''' is caught, the transaction is aborted, and the sub returns quietly, leaving the object
    ''' filled only up to the step that failed. HydrwObject is checked again after
    ''' ReadConnectionModelProperties, which receives it. If it is Nothing, Exit Sub still runs
    ''' Finally, so the transaction is disposed without being committed.
    ''' </summary>
    Public Sub ReadData(ByVal acPolyLine As Autodesk.AutoCAD.DatabaseServices.Polyline, ByRef HydrwObject As HyDrawSystem.Connection)
        ' we are passing the object by reference because we want to modify the user entered value if exists.

        Dim acDwg As Database = acDocument.Database
        Dim acTrans As Transaction
        acTrans = acDwg.TransactionManager.StartTransaction
        Try
            ' The shape ID is the polyline's handle value and is set before any property is read.
            HydrwObject.Symbol.ShapeID = acPolyLine.Handle.Value
            ReadConnectionModelProperties(acTrans, acPolyLine, HydrwObject)
            If HydrwObject Is Nothing Then
                Exit Sub
            End If

            ' Visibility comes from one of two places. If the extension dictionary holds a
            ' "VESTHyDraw" Xrecord with data, ReadDisplayProp handles it. Otherwise each display
            ' property is set to Shown or Hidden through IsPropertyVisible. "AccessoryID" is
            ' skipped in that loop and keeps whatever visibility it already had.
            If SymbolWithISODisplayProperty(acTrans, acPolyLine) Then
                ReadDisplayProp(acPolyLine, HydrwObject)
            Else
                For i As Integer = 0 To HydrwObject.Symbol.DisplayProperties.Count - 1
                    If Not HydrwObject.Symbol.DisplayProperties.Item(i).InternalName = "AccessoryID" Then
                        If IsPropertyVisible(acPolyLine, HydrwObject.Symbol.DisplayProperties.Item(i).InternalName, acTrans) Then
                            HydrwObject.Symbol.DisplayProperties.Item(i).Visible = DisplayState.Shown
                        Else
                            HydrwObject.Symbol.DisplayProperties.Item(i).Visible = DisplayState.Hidden
                        End If
                    End If
                Next
            End If

            ' The design note is the flattened XData stored under the application name
            ' "HyDrawDesignNotes".
            Dim strDesignNote As String = ReadDesignNote(acPolyLine)
            HydrwObject.DesignData.DesignNote = strDesignNote

            ' Three InternalProperties rows are copied onto the symbol: "Connection" to
            ' SymbolType, "ConnectionType" (the builders' LineType) to PhysicalConnection, and
            ' "ItemID" to ItemID. A missing row leaves the symbol field unchanged.
            If HydrwObject.InternalProperties.PropertyExists("Connection") Then
                HydrwObject.Symbol.SymbolType = HydrwObject.InternalProperties.Item("Connection")
            End If
            If HydrwObject.InternalProperties.PropertyExists("ConnectionType") Then
                HydrwObject.Symbol.PhysicalConnection = HydrwObject.InternalProperties.Item("ConnectionType")
            End If
            If HydrwObject.InternalProperties.PropertyExists("ItemID") Then
                HydrwObject.Symbol.ItemID = HydrwObject.InternalProperties.Item("ItemID")
            End If
            ' The item ID is made visible whether or not an "ItemID" row was found.
            HydrwObject.Symbol.ItemID.Visible = True

            ' Net info is read last, so Commit is reached only when every earlier step has
            ' succeeded.
            HydrwObject.Symbol.ConnectionNet = ReadNetInfoData(acPolyLine)
            acTrans.Commit()
        Catch ex As System.Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the net info kept in the entity's "HyDrawNetInfo" XData, or an empty string when
    ''' there is none. For a polyline, the first ASCII string entry is returned unchanged. Any other
    ''' entity has its whole buffer joined by GetStrFromBuffer and parsed as XML; a parse failure
    ''' gives an empty string.
    ''' </summary>
    Public Function ReadNetInfoData(ByVal oEntity As Entity) As String
        Dim acNetInforesultBuffer As ResultBuffer = oEntity.GetXDataForApplication("HyDrawNetInfo")
        If acNetInforesultBuffer Is Nothing Then
            Return String.Empty
        Else
            If TypeOf oEntity Is Polyline Then
                For Each qTypedVal As TypedValue In acNetInforesultBuffer
                    Try
                        ' Each entry is tried separately, so an entry that fails to read or
                        ' convert is passed over and the loop moves on to the next one.
                        If qTypedVal.TypeCode = DxfCode.ExtendedDataAsciiString Then
                            Return CType(qTypedVal.Value, String)
                        End If
                    Catch ex As Exception

                    End Try

                Next
            Else
                Dim strNetInfo As String = GetStrFromBuffer(acNetInforesultBuffer)
                Try
                    ' Re-serializing through XDocument returns indented XML without an XML
                    ' declaration, not the stored text exactly as it was saved.
                    Return XDocument.Parse(strNetInfo).ToString()
                Catch
                End Try

            End If
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the entity's extension dictionary has a "VESTHyDraw" entry that opens
    ''' as an Xrecord with non-Nothing data. A missing key makes GetAt throw, and an entry of
    ''' another type fails the assignment; both land in the Catch and give False. The dictionary
    ''' itself is opened before the Try, so an error opening it reaches the caller, which in
    ''' ReadData is its own Catch.
    ''' </summary>
    Public Function SymbolWithISODisplayProperty(ByVal acTrans As Transaction, ByVal oEntity As Entity) As Boolean
        Dim acresultBuffer As ResultBuffer
        Dim acDBDictionary As DBDictionary
        Dim acXrecord As Xrecord
        acDBDictionary = acTrans.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
        Dim acObjectId As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Try
            acObjectId = acDBDictionary.GetAt("VESTHyDraw")
            acXrecord = acTrans.GetObject(acObjectId, OpenMode.ForRead)

            acresultBuffer = acXrecord.Data
        Catch
            acresultBuffer = Nothing
        End Try
        If Not acresultBuffer Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the design note as the flattened XData string under "HyDrawDesignNotes".
    ''' </summary>
    Public Function ReadDesignNote(ByVal oEntity As Entity) As String
        'Call method to read data of HyDraw X data

        Dim strDesignNote As String = ReadEntityXDataAsString(oEntity, "HyDrawDesignNotes")
        Return strDesignNote
    End Function

    ''' <summary>
    ''' GetXDataForApplication returns Nothing when the entity has no XData for AppName, and that
    ''' Nothing is passed to GetStrFromBuffer as it is.
    ''' </summary>
    Private Function ReadEntityXDataAsString(ByVal oEntity As Entity, ByVal AppName As String) As String
        Dim acresultBuffer As ResultBuffer
        acresultBuffer = oEntity.GetXDataForApplication(AppName)

        Dim StrProperty As String = GetStrFromBuffer(acresultBuffer)


        Return StrProperty
    End Function
    ''' <summary>
    ''' Looks up one Value attribute in an XML string of the shape the builders produce. Text that
    ''' fails to parse gives an empty string. The search starts at the document's first child node,
    ''' which for the builders' output is &lt;Connection&gt;; it visits every child whose element
    ''' name equals SectionName and returns the Value of the first Property whose InternalName
    ''' matches exactly, with case counting. For example, section "InternalProperties" and name
    ''' "ItemID" return the stored item ID, with entities such as &amp;lt; decoded back to &lt;.
    ''' </summary>
    Private Function GetPropValueFromInternalName(ByVal StrProperty As String, ByVal InternalName As String, ByVal SectionName As String) As String

        Dim xmlDoc As XmlDocument
        xmlDoc = New XmlDocument()
        Try
            xmlDoc.LoadXml(StrProperty)
        Catch ex As System.Exception
            Return String.Empty
        End Try

        If xmlDoc.ChildNodes.Item(0).ChildNodes.Count > 0 Then
            Dim nodIneer As XmlNode
            For nIndex As Integer = 0 To xmlDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                If xmlDoc.ChildNodes.Item(0).ChildNodes(nIndex).Name = SectionName Then
                    For Each nodIneer In xmlDoc.ChildNodes.Item(0).ChildNodes(nIndex).ChildNodes()
                        If nodIneer.Attributes.GetNamedItem("InternalName").InnerText = InternalName Then
                            Return nodIneer.Attributes.GetNamedItem("Value").InnerText
                        End If
                    Next
                End If
            Next
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Does the same lookup as GetPropValueFromInternalName, but reads the XML from the polyline's
    ''' Xrecord using the caller's transaction. A polyline that fails IsValidConnection, a Nothing
    ''' buffer, or text that does not parse each gives an empty string.
    ''' </summary>
    Public Function GetPropValue(ByVal actrans As Transaction, ByVal oConnection As Polyline, ByVal InternalName As String, ByVal SectionName As String) As String
        If IsValidConnection(oConnection) Then
            Dim acRbuff As ResultBuffer = GetXRecordData(actrans, oConnection)

            If acRbuff Is Nothing Then
                Return String.Empty
            End If

            ' The result buffer is flattened into one string before it is parsed as XML.
            Dim StrProperty As String = GetStrFromBuffer(acRbuff)
            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument()

            Try
                xmlDoc.LoadXml(StrProperty)
            Catch ex As System.Exception
                Return String.Empty

            End Try

            ' Only direct children of the first node are compared with SectionName, and the first
            ' Property that matches wins, even if later sections hold the same InternalName.
            If xmlDoc.ChildNodes.Item(0).ChildNodes.Count > 0 Then
                Dim nodIneer As XmlNode
                For nIndex As Integer = 0 To xmlDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                    If xmlDoc.ChildNodes.Item(0).ChildNodes(nIndex).Name = SectionName Then
                        For Each nodIneer In xmlDoc.ChildNodes.Item(0).ChildNodes(nIndex).ChildNodes()
                            If nodIneer.Attributes.GetNamedItem("InternalName").InnerText = InternalName Then
                                Return nodIneer.Attributes.GetNamedItem("Value").InnerText
                            End If
                        Next
                    End If
                Next
            End If
        End If
        Return String.Empty
    End Function
End Class
