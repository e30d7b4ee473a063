' Stands in for HyDrawCAD_DesignNote.HelperClass (design notes of symbols and connections), part of
' an assembly that is not in the repository. A design note icon is an entity whose HyDrawDesignNotes
' XData holds XML with the handle of its owner in a SymbolID element.
Imports System.Xml.Linq
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports ObdeVex

Namespace Global.HyDrawCAD_DesignNote

    Public Class HelperClass

        ''' <summary>
        ''' Moves the design note icons of a symbol or connection by the transform that moved it.
        ''' The icons are looked up in the owner's space unless their ids are given.
        ''' </summary>
        Public Shared Sub RelocateDesignNoteIcon(ByVal acTrans As Transaction, ByVal oOwner As Entity, ByVal oTransform As Matrix3d, Optional ByVal IsSymbol As Boolean = False, Optional ByVal oIconIDs As ObjectIdCollection = Nothing)
            If oIconIDs Is Nothing Then
                TransformLinkedEntities(acTrans, oOwner, "HyDrawDesignNotes", oTransform)
            Else
                For Each oIconID As ObjectId In oIconIDs
                    Dim oIcon As Entity = acTrans.GetObject(oIconID, OpenMode.ForWrite)
                    oIcon.TransformBy(oTransform)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Applies the transform to every entity in the owner's space whose XData for AppName holds
        ''' XML with a SymbolID element equal to the owner's handle (decimal).
        ''' </summary>
        Friend Shared Sub TransformLinkedEntities(ByVal acTrans As Transaction, ByVal oOwner As Entity, ByVal AppName As String, ByVal oTransform As Matrix3d)
            Dim strHandle As String = oOwner.Handle.Value.ToString
            Dim oSpace As BlockTableRecord = acTrans.GetObject(oOwner.OwnerId, OpenMode.ForRead)
            For Each oID As ObjectId In oSpace
                Dim oEntity As Entity = TryCast(acTrans.GetObject(oID, OpenMode.ForRead), Entity)
                If oEntity Is Nothing OrElse oEntity.ObjectId = oOwner.ObjectId Then Continue For
                Dim oXData As ResultBuffer = oEntity.GetXDataForApplication(AppName)
                If oXData Is Nothing Then Continue For
                Try
                    Dim oSymbolID As XElement = XDocument.Parse(PublicFunctions.GetStrFromBuffer(oXData)).Descendants("SymbolID").FirstOrDefault
                    If oSymbolID IsNot Nothing AndAlso oSymbolID.Value = strHandle Then
                        oEntity.UpgradeOpen()
                        oEntity.TransformBy(oTransform)
                        oEntity.DowngradeOpen()
                    End If
                Catch ex As System.Exception
                End Try
            Next
        End Sub
    End Class

End Namespace
