' Stands in for HyDrawCAD_InsertSymbol.SymbolProperty (what a drawn HyDraw entity is), part of an
' assembly that is not in the repository. The tests read the XData and xrecords that the plug-in
' writes and reads: VESTHyDraw (symbols and connections), VESTHyDrawEnv (envelopes),
' JumpingReference, HyDrawBalloon, and the PORT block of port symbols.
Imports System.Data
Imports System.Xml
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD2024_Utility
Imports ObdeVex

Namespace Global.HyDrawCAD_InsertSymbol

    Public Class SymbolProperty
        Private acDocument As Document
        Private mvarDisplayVisibility As Dictionary(Of String, Boolean) = Nothing

        Public Sub New(ByVal Doc As Document, Optional ByVal oUtility As CUtility = Nothing, Optional ByVal oSettings As Settings = Nothing, Optional ByVal oHyDrawUnits As HyDrawUnits = Nothing)
            acDocument = Doc
        End Sub

        Public Function IsValidSymbol(ByVal oEntity As Entity) As Boolean
            Return PublicFunctions.IsValidSymbol(oEntity)
        End Function

        Public Function IsValidSubSystem(ByVal oEntity As Entity) As Boolean
            Return PublicFunctions.IsValidSubSystem(oEntity)
        End Function

        ''' <summary>
        ''' True for a connection line: a polyline carrying VESTHyDraw XData.
        ''' </summary>
        Public Function IsHyDrawConnector(ByVal oEntity As Entity) As Boolean
            Return PublicFunctions.IsValidConnection(oEntity)
        End Function

        ''' <summary>
        ''' True for a port symbol: a reference of the PORT block (the dynamic block's name counts).
        ''' </summary>
        Public Function IsPortSymbol(ByVal oEntity As Entity) As Boolean
            Dim oBlkRef As BlockReference = TryCast(oEntity, BlockReference)
            If oBlkRef Is Nothing Then Return False
            Dim strName As String = oBlkRef.Name
            If oBlkRef.IsDynamicBlock Then
                Using acTrans As OpenCloseTransaction = oBlkRef.Database.TransactionManager.StartOpenCloseTransaction()
                    strName = CType(acTrans.GetObject(oBlkRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
                    acTrans.Commit()
                End Using
            End If
            Return strName.ToUpperInvariant = PublicFunctions.SymbolPortBlockName
        End Function

        Public Function IsPortSymbol(ByVal oSymbolID As ObjectId) As Boolean
            If oSymbolID.IsNull OrElse oSymbolID.IsErased Then Return False
            Using acTrans As OpenCloseTransaction = oSymbolID.Database.TransactionManager.StartOpenCloseTransaction()
                Dim oEntity As Entity = TryCast(acTrans.GetObject(oSymbolID, OpenMode.ForRead), Entity)
                acTrans.Commit()
                Return IsPortSymbol(oEntity)
            End Using
        End Function

        ''' <summary>
        ''' True for an envelope: a polyline carrying VESTHyDrawEnv XData.
        ''' </summary>
        Public Function IsEnvelope(ByVal oObject As DBObject) As Boolean
            If Not TypeOf oObject Is Polyline Then Return False
            Return oObject.GetXDataForApplication("VESTHyDrawEnv") IsNot Nothing
        End Function

        ''' <summary>
        ''' True for a jumping reference: a block reference carrying JumpingReference XData.
        ''' </summary>
        Public Function IsHyDrawJumpingReference(ByVal oEntity As Entity) As Boolean
            If Not TypeOf oEntity Is BlockReference Then Return False
            Return oEntity.GetXDataForApplication("JumpingReference") IsNot Nothing
        End Function

        ''' <summary>
        ''' The ComponentTypeGroup property of the symbol (SlipinCartridgeInsert, HoseAssembly, ...),
        ''' or an empty string.
        ''' </summary>
        Public Function GetComponentTypeGroup(ByVal oEntity As Entity) As String
            Return ReadPropertyValue(oEntity, ConXdataAppName, "ComponentTypeGroup")
        End Function

        Public Function IsHose(ByVal oEntity As Entity) As Boolean
            Return GetComponentTypeGroup(oEntity).ToUpperInvariant.Contains("HOSE")
        End Function

        ''' <summary>
        ''' False only when the symbol's IncludeInPartList property says No/False/0.
        ''' </summary>
        Public Function IsIncludedinPartList(ByVal oEntity As Entity) As Boolean
            Dim strValue As String = ReadPropertyValue(oEntity, ConXdataAppName, "IncludeInPartList").Trim.ToUpperInvariant
            Return Not (strValue = "NO" OrElse strValue = "FALSE" OrElse strValue = "0")
        End Function

        ''' <summary>
        ''' The item ID (ITEM# attribute) of a symbol; empty for other entities.
        ''' </summary>
        Public Function GetItemID(ByVal oEntity As Entity, ByVal acTrans As Transaction) As String
            If Not TypeOf oEntity Is BlockReference Then Return String.Empty
            Return PublicFunctions.GetItemID(CType(oEntity, BlockReference), acTrans)
        End Function

        Public Function GetItemID(ByVal oSymbolID As ObjectId) As String
            If oSymbolID.IsNull OrElse oSymbolID.IsErased Then Return String.Empty
            Using acTrans As OpenCloseTransaction = oSymbolID.Database.TransactionManager.StartOpenCloseTransaction()
                Dim strItemID As String = GetItemID(TryCast(acTrans.GetObject(oSymbolID, OpenMode.ForRead), Entity), acTrans)
                acTrans.Commit()
                Return strItemID
            End Using
        End Function

        ''' <summary>
        ''' The ItemID property of an envelope, or an empty string.
        ''' </summary>
        Public Function GetEnvelopeItemID(ByVal oEnvelopeID As ObjectId) As String
            If oEnvelopeID.IsNull OrElse oEnvelopeID.IsErased Then Return String.Empty
            Using acTrans As OpenCloseTransaction = oEnvelopeID.Database.TransactionManager.StartOpenCloseTransaction()
                Dim oEnvelope As Entity = TryCast(acTrans.GetObject(oEnvelopeID, OpenMode.ForRead), Entity)
                acTrans.Commit()
                Return ReadPropertyValue(oEnvelope, "VESTHyDrawEnv", strItemIDIntName)
            End Using
        End Function

        ''' <summary>
        ''' The text of the binary (1004) chunks of the entity's XData for AppName.
        ''' </summary>
        Public Function ReadEntityXDataAsString(ByVal oEntity As Entity, ByVal AppName As String) As String
            Return PublicFunctions.GetStrFromBuffer(oEntity.GetXDataForApplication(AppName))
        End Function

        ''' <summary>
        ''' Whether a new label of this connection display property is shown: True when one of its
        ''' links to a line type in HyDrawData is marked visible.
        ''' </summary>
        Public Function CheckConnectionDisplayPropertyVisiblity(ByVal InternalName As String) As Boolean
            If mvarDisplayVisibility Is Nothing Then
                mvarDisplayVisibility = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
                Try
                    Using oConnectionData As New HyDrawCAD_DataInterface.ConnectionLineData
                        Dim oTable As DataTable = oConnectionData.GetConnectionDisplayPropertyVisibility()
                        If oTable IsNot Nothing Then
                            For Each oRow As DataRow In oTable.Rows
                                Dim strName As String = oRow("InternalName").ToString
                                Dim bVisible As Boolean = Not IsDBNull(oRow("isVisible")) AndAlso CBool(oRow("isVisible"))
                                If mvarDisplayVisibility.ContainsKey(strName) Then bVisible = bVisible Or mvarDisplayVisibility(strName)
                                mvarDisplayVisibility(strName) = bVisible
                            Next
                        End If
                    End Using
                Catch ex As System.Exception
                End Try
            End If
            Dim bIsVisible As Boolean = False
            If InternalName IsNot Nothing Then mvarDisplayVisibility.TryGetValue(InternalName, bIsVisible)
            Return bIsVisible
        End Function

        ''' <summary>
        ''' Moves the balloons of a symbol (entities whose HyDrawBalloon XData names the symbol) by
        ''' the transform that moved the symbol.
        ''' </summary>
        Public Sub RelocateBalloons(ByVal oSymbol As BlockReference, ByVal oTransform As Matrix3d, ByVal acTrans As Transaction, Optional ByVal IsMirrored As Boolean = False)
            HyDrawCAD_DesignNote.HelperClass.TransformLinkedEntities(acTrans, oSymbol, BalloonXdataAppName, oTransform)
        End Sub

        ''' <summary>
        ''' Writes the value of a model property into the connection's VESTHyDraw xrecord. Nothing is
        ''' written when the entity has no such property.
        ''' </summary>
        Public Sub UpadateModelPropertyValue(ByVal oEntity As Entity, ByVal oProperty As HyDrawSystem.PropertySpec)
            Dim oConnectionProperties As New ConnectionProperties(acDocument)
            Using acTrans As Transaction = acDocument.TransactionManager.StartTransaction()
                Try
                    Dim oXml As New XmlDocument
                    oXml.LoadXml(PublicFunctions.GetStrFromBuffer(oConnectionProperties.GetXRecordData(acTrans, oEntity)))
                    Dim oNode As XmlElement = oXml.SelectSingleNode("/*/" & strModelData & "/*[@" & strInternalName & "=""" & oProperty.InternalName & """]")
                    If oNode IsNot Nothing Then
                        oNode.SetAttribute(strValue, oProperty.Value)
                        ConnectionProperties.AddXRecordData(acTrans, oEntity, PublicFunctions.GetBufferFromString(oXml.InnerXml, ConXdataAppName))
                    End If
                    acTrans.Commit()
                Catch ex As System.Exception
                    acTrans.Abort()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' The Value of the first element of the entity's XData XML (for AppName) whose InternalName
        ''' is InternalName, or an empty string.
        ''' </summary>
        Private Function ReadPropertyValue(ByVal oEntity As Entity, ByVal AppName As String, ByVal InternalName As String) As String
            If oEntity Is Nothing Then Return String.Empty
            Try
                Dim oXml As New XmlDocument
                oXml.LoadXml(ReadEntityXDataAsString(oEntity, AppName))
                For Each oNode As XmlElement In oXml.GetElementsByTagName("*")
                    If oNode.GetAttribute(strInternalName) = InternalName Then Return oNode.GetAttribute(strValue)
                Next
            Catch ex As System.Exception
            End Try
            Return String.Empty
        End Function
    End Class

End Namespace
