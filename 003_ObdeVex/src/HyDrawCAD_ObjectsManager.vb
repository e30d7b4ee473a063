' Stands in for HyDrawCAD_ObjectsManager.HyDrawObjectsManager (the HyDraw system of a drawing), part
' of an assembly that is not in the repository. Here the system holds the connections of each
' drawing as HyDrawSystem.Connection, keyed by the decimal handle of their polyline.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports ObdeVex

Namespace Global.HyDrawCAD_ObjectsManager

    Public Class HyDrawObjectsManager
        Private Shared mvarSystems As New Dictionary(Of Document, HyDrawSystemObjects)

        ''' <summary>
        ''' The HyDraw objects of one drawing.
        ''' </summary>
        Public Class HyDrawSystemObjects
            Private mvarItems As New Dictionary(Of String, HyDrawSystem.Connection)

            ''' <summary>
            ''' The object whose polyline has this handle (decimal), or Nothing.
            ''' </summary>
            Public Function GetItembyID(ByVal ID As String) As HyDrawSystem.Connection
                Dim oItem As HyDrawSystem.Connection = Nothing
                mvarItems.TryGetValue(ID, oItem)
                Return oItem
            End Function

            Friend Sub SetItem(ByVal ID As String, ByVal oItem As HyDrawSystem.Connection)
                If oItem Is Nothing Then
                    mvarItems.Remove(ID)
                Else
                    mvarItems(ID) = oItem
                End If
            End Sub
        End Class

        ''' <summary>
        ''' The system of the active drawing.
        ''' </summary>
        Public Shared ReadOnly Property ActiveHydrawSystem As HyDrawSystemObjects
            Get
                Return SystemOf(Core.Application.DocumentManager.MdiActiveDocument)
            End Get
        End Property

        ''' <summary>
        ''' Reads the object again from the drawing into the system of its drawing: a connection line
        ''' is (re)read with its properties; an erased or other object is taken out. The two optional
        ''' arguments are not used here.
        ''' </summary>
        Public Shared Sub UpdateActiveHyDrawSystem(ByVal ObjID As ObjectId, Optional ByVal oSystem As Object = Nothing, Optional ByVal oArgs As Object = Nothing)
            If ObjID.IsNull Then Exit Sub
            Dim acDocument As Document = Core.Application.DocumentManager.GetDocument(ObjID.Database)
            If acDocument Is Nothing Then Exit Sub
            Dim strID As String = ObjID.Handle.Value.ToString
            Dim oConnection As HyDrawSystem.Connection = Nothing
            If Not ObjID.IsErased Then
                Using acTrans As OpenCloseTransaction = ObjID.Database.TransactionManager.StartOpenCloseTransaction()
                    Dim oEntity As Entity = TryCast(acTrans.GetObject(ObjID, OpenMode.ForRead), Entity)
                    If oEntity IsNot Nothing AndAlso PublicFunctions.IsValidConnection(oEntity) Then
                        oConnection = New HyDrawSystem.Connection
                        Dim oConnectionProperties As New ConnectionProperties(acDocument)
                        oConnectionProperties.ReadData(CType(oEntity, Polyline), oConnection)
                    End If
                    acTrans.Commit()
                End Using
            End If
            SystemOf(acDocument).SetItem(strID, oConnection)
        End Sub

        Private Shared Function SystemOf(ByVal acDocument As Document) As HyDrawSystemObjects
            If Not mvarSystems.ContainsKey(acDocument) Then mvarSystems(acDocument) = New HyDrawSystemObjects
            Return mvarSystems(acDocument)
        End Function
    End Class

End Namespace
