' Stands in for HyDrawCAD_JumpingReferance.ClsJumpingReferance (jumping references: named tags that
' carry a connection from one place of a drawing to another), part of an assembly that is not in the
' repository. A jumping reference is a reference of the JumpingReference block of the symbol library
' whose JumpingReference XData is read by the plug-in as: 2 the name, 7 the handle of its line,
' 8 its alignment (counting the application name as 1).
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports ObdeVex

Namespace Global.HyDrawCAD_JumpingReferance

    Public Class ClsJumpingReferance
        ''' <summary>The name of the jumping-reference block, of its XData application and of its type.</summary>
        Private Const JumpingRefName As String = "JumpingReference"

        ''' <summary>
        ''' When set, an end joined to another connection also gets a reference (the line is to be
        ''' broken there); otherwise only an end joined to nothing does.
        ''' </summary>
        Public Shared BreakReqd As Boolean = False

        ''' <summary>
        ''' Puts a jumping reference on the start and/or end of the connection when that end is free.
        ''' JRName names it; Nothing takes the first name (A, B, ..., Z, AA, ...) not used in the
        ''' drawing. Nothing is inserted when the library has no JumpingReference.dwg.
        ''' </summary>
        Public Sub CheckFreeEndPoint(ByVal ConObjID As ObjectId, ByVal JRName As String, ByVal CheckStart As Boolean, ByVal CheckEnd As Boolean)
            Dim acDocument As Document = Core.Application.DocumentManager.GetDocument(ConObjID.Database)
            ' A line just drawn is not yet known to the plug-in (it learns of it when drawn): its ends are read first.
            Using acTrans As Transaction = acDocument.TransactionManager.StartOpenCloseTransaction()
                ConnectionsManager.UpdateConnectionInfo(acTrans.GetObject(ConObjID, OpenMode.ForRead), acDocument)
            End Using
            Dim oConnection As ObdeVex.Connection = ConnectionsManager.GetConnection(acDocument, ConObjID)
            If oConnection Is Nothing Then Exit Sub
            Dim bStartFree As Boolean = CheckStart AndAlso Not oConnection.isStartContsToSymbol AndAlso (BreakReqd OrElse Not oConnection.isStartContsToConnection)
            Dim bEndFree As Boolean = CheckEnd AndAlso Not oConnection.isEndContsToSymbol AndAlso (BreakReqd OrElse Not oConnection.isEndContsToConnection)
            If Not bStartFree AndAlso Not bEndFree Then Exit Sub

            Dim strPath As String = New HyDrawCAD2024_Utility.CUtility().SymbolLibraryPath & "\Miscellaneous Symbols\dwg\JumpingReference.dwg"
            If Not File.Exists(strPath) Then Exit Sub

            Using acDocLock As DocumentLock = acDocument.LockDocument()
                Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
                    Dim acBlkTbl As BlockTable = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)
                    Dim oBlockID As ObjectId
                    If acBlkTbl.Has(JumpingRefName) Then
                        oBlockID = acBlkTbl.Item(JumpingRefName)
                    Else
                        Using acDb As New Database(False, True)
                            acDb.ReadDwgFile(strPath, FileShare.Read, True, "")
                            oBlockID = acDocument.Database.Insert(JumpingRefName, acDb, True)
                        End Using
                    End If
                    RegisterApplication(acTrans, acDocument.Database)

                    Dim acPLine As Polyline = acTrans.GetObject(ConObjID, OpenMode.ForRead)
                    Dim acSpace As BlockTableRecord = acTrans.GetObject(acPLine.OwnerId, OpenMode.ForWrite)
                    If String.IsNullOrEmpty(JRName) Then JRName = GetFreeName(acTrans, acSpace)
                    If bStartFree Then AddReference(acTrans, acSpace, oBlockID, acPLine, True, JRName)
                    If bEndFree Then AddReference(acTrans, acSpace, oBlockID, acPLine, False, JRName)
                    acTrans.Commit()
                End Using
            End Using
        End Sub

        Private Sub AddReference(ByVal acTrans As Transaction, ByVal acSpace As BlockTableRecord, ByVal oBlockID As ObjectId, ByVal acPLine As Polyline, ByVal AtStart As Boolean, ByVal JRName As String)
            Dim oPoint As Point3d = If(AtStart, acPLine.StartPoint, acPLine.EndPoint)
            Dim oInner As Point3d = acPLine.GetPoint3dAt(If(AtStart, 1, acPLine.NumberOfVertices - 2))
            Dim oDirection As Vector3d = oInner.GetVectorTo(oPoint)
            Dim strAlignment As String
            If Math.Abs(oDirection.X) >= Math.Abs(oDirection.Y) Then
                strAlignment = If(oDirection.X >= 0, "RIGHT", "LEFT")
            Else
                strAlignment = If(oDirection.Y >= 0, "TOP", "BOTTOM")
            End If

            Dim acBlkRef As New BlockReference(oPoint, oBlockID)
            acBlkRef.Layer = acPLine.Layer
            acSpace.AppendEntity(acBlkRef)
            acTrans.AddNewlyCreatedDBObject(acBlkRef, True)
            acBlkRef.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, JumpingRefName),
                                              New TypedValue(DxfCode.ExtendedDataAsciiString, JRName),
                                              New TypedValue(DxfCode.ExtendedDataAsciiString, If(AtStart, "StartPoint", "EndPoint")),
                                              New TypedValue(DxfCode.ExtendedDataReal, oPoint.X),
                                              New TypedValue(DxfCode.ExtendedDataReal, oPoint.Y),
                                              New TypedValue(DxfCode.ExtendedDataAsciiString, JumpingRefName),
                                              New TypedValue(DxfCode.ExtendedDataAsciiString, acPLine.Handle.Value.ToString),
                                              New TypedValue(DxfCode.ExtendedDataAsciiString, strAlignment))
        End Sub

        Private Function GetFreeName(ByVal acTrans As Transaction, ByVal acSpace As BlockTableRecord) As String
            Dim oUsed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each oID As ObjectId In acSpace
                Dim oEntity As Entity = TryCast(acTrans.GetObject(oID, OpenMode.ForRead), Entity)
                If Not TypeOf oEntity Is BlockReference Then Continue For
                Dim oXData As ResultBuffer = oEntity.GetXDataForApplication(JumpingRefName)
                If oXData Is Nothing Then Continue For
                For Each oValue As TypedValue In oXData
                    If oValue.TypeCode = DxfCode.ExtendedDataAsciiString Then
                        oUsed.Add(oValue.Value.ToString)
                        Exit For
                    End If
                Next
            Next
            Dim i As Integer = 0
            Do
                Dim strName As String = String.Empty
                Dim n As Integer = i
                Do
                    strName = Chr(65 + n Mod 26) & strName
                    n = n \ 26 - 1
                Loop While n >= 0
                If Not oUsed.Contains(strName) Then Return strName
                i += 1
            Loop
        End Function

        Private Sub RegisterApplication(ByVal acTrans As Transaction, ByVal acDatabase As Database)
            Dim acRegAppTbl As RegAppTable = acTrans.GetObject(acDatabase.RegAppTableId, OpenMode.ForRead)
            If acRegAppTbl.Has(JumpingRefName) Then Exit Sub
            acRegAppTbl.UpgradeOpen()
            Dim acRegAppRec As New RegAppTableRecord
            acRegAppRec.Name = JumpingRefName
            acRegAppTbl.Add(acRegAppRec)
            acTrans.AddNewlyCreatedDBObject(acRegAppRec, True)
        End Sub
    End Class

End Namespace
