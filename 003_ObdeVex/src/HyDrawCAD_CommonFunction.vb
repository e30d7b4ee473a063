' Stands in for HyDrawCAD_CommonFunction.CCommand (selection helpers), part of an assembly that is not
' in the repository.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Global.HyDrawCAD_CommonFunction

    Public Class CCommand

        ''' <summary>
        ''' The HyDraw connection lines (polylines with VESTHyDraw XData) that cross or lie inside the
        ''' extents of the entity, in the active drawing. Empty when nothing is found.
        ''' </summary>
        Public Function SelectPolygonCrossing(ByVal oEntityID As ObjectId) As ObjectIdCollection
            Dim oSelected As New ObjectIdCollection
            Dim acDocument As Document = Core.Application.DocumentManager.MdiActiveDocument
            Dim oExtents As Extents3d
            Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                oExtents = CType(acTrans.GetObject(oEntityID, OpenMode.ForRead), Entity).GeometricExtents
                acTrans.Commit()
            End Using
            Dim oPoints As New Point3dCollection
            oPoints.Add(oExtents.MinPoint)
            oPoints.Add(New Point3d(oExtents.MaxPoint.X, oExtents.MinPoint.Y, 0))
            oPoints.Add(oExtents.MaxPoint)
            oPoints.Add(New Point3d(oExtents.MinPoint.X, oExtents.MaxPoint.Y, 0))
            Dim oFilter As New SelectionFilter(New TypedValue() {New TypedValue(CInt(DxfCode.Start), "LWPOLYLINE"), New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "VESTHyDraw")})
            Dim oResult As PromptSelectionResult = acDocument.Editor.SelectCrossingPolygon(oPoints, oFilter)
            If oResult.Status = PromptStatus.OK Then
                For Each oID As ObjectId In oResult.Value.GetObjectIds()
                    oSelected.Add(oID)
                Next
            End If
            Return oSelected
        End Function
    End Class

End Namespace
