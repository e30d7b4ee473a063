' Nested AutoCAD overrules that change how grips and object snaps behave. The osnap overrule
' rebuilds a database-resident lightweight polyline as temporary straight lines, one per segment,
' and merges their snap points into the caller's collection. The symbol grip overrule reads the
' block's attribute references in a transaction, then deletes base grips that sit exactly on
' chosen attribute points. The balloon overrule supplies no grips at all. The remaining grip and
' transform overrides only forward to the base class, and the classes keep no shared state.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports ZalviNex_CommonFunction.CommandControl
Imports ZalviNex_CommonFunction.CADIntegration
Imports ZalviNex_CommonFunction.GeneralFileManagement
Imports ZalviNex_CommonFunction.GeometryOperations
Imports ZalviNex_CommonFunction.HYDTextInsert
Imports ZalviNex_CommonFunction.AutoCADIntegration
Imports ZalviNex_CommonFunction.ACadSymbolDefinition
Imports ZalviNex_CommonFunction.ACadSymbolDefinition.ACadSymbolLibraryManagementForm
Imports Autodesk.AutoCAD
Imports ZalviNex_CommonFunction.DebugControl

Partial Public Class ConnectionsManager
    Implements IExtensionApplication

    ''' <summary>
    ''' Forwards both grip calls to the default behavior. Any exception is swallowed, so a failure
    ''' leaves whatever grips were added before it.
    ''' </summary>
    Friend Class ConGripOverrule ' Handles displaying, modifying and overruling of grip properties.
        Inherits GripOverrule

        Public Overrides Sub GetGripPoints(entity As Entity, grips As GripDataCollection, curViewUnitSize As Double, gripSize As Integer, curViewDir As Vector3d, bitFlags As GetGripPointsFlags)
            Try
                MyBase.GetGripPoints(entity, grips, curViewUnitSize, gripSize, curViewDir, bitFlags)
            Catch ex As System.Exception
            End Try
        End Sub

        Public Overrides Sub MoveGripPointsAt(entity As Entity, grips As GripDataCollection, offset As Vector3d, bitFlags As MoveGripPointsFlags)
            Try
                MyBase.MoveGripPointsAt(entity, grips, offset, bitFlags)
            Catch ex As System.Exception
            End Try
        End Sub

    End Class

    Friend Class ConOsnapOverrule ' Modifies existing object snap behavior
        Inherits OsnapOverrule
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Only lightweight Polyline entities get custom snaps. Every other entity type goes
        ''' straight to the default implementation.
        ''' </summary>
        Public Overrides Sub GetObjectSnapPoints(entity As Entity, snapMode As ObjectSnapModes, gsSelectionMark As IntPtr, pickPoint As Point3d, lastPoint As Point3d, viewTransform As Matrix3d, snapPoints As Point3dCollection, geometryIds As IntegerCollection)
            Try
                If Not TypeOf entity Is DatabaseServices.Polyline Then
                    MyBase.GetObjectSnapPoints(entity, snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds)
                    Exit Sub
                End If
                ' A polyline with a null Id is not database-resident, such as a drag clone, so it
                ' keeps the default snaps.
                If entity.Id.IsNull Then
                    MyBase.GetObjectSnapPoints(entity, snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds)
                    Exit Sub
                End If
                Dim ply As DatabaseServices.Polyline = CType(entity, DatabaseServices.Polyline)
                ' Each segment becomes a straight Line between consecutive vertices, whatever its
                ' bulge. With n vertices the loop runs i = 0 to n-2, giving n-1 segments. For
                ' example, 4 vertices give 0-1, 1-2 and 2-3. With 0 or 1 vertices the loop does
                ' not run.
                For i As Integer = 0 To ply.NumberOfVertices - 2
                    Dim aLine As New Line(ply.GetPoint3dAt(i), ply.GetPoint3dAt(i + 1))
                    ' Each segment appends its snap points to the shared snapPoints and
                    ' geometryIds collections, so results from all segments build up.
                    aLine.GetObjectSnapPoints(snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds)
                    ' The temporary Line is never added to a database and is released as soon as
                    ' its snaps are gathered.
                    aLine.Dispose()
                Next
                ' A closed polyline adds the last-to-first segment, for example 3-0 with 4
                ' vertices. The check for more than 2 vertices stops a 2-vertex polyline from
                ' adding a second copy of its only segment.
                If ply.Closed AndAlso ply.NumberOfVertices > 2 Then
                    Dim closeLine As New Line(ply.GetPoint3dAt(ply.NumberOfVertices - 1), ply.GetPoint3dAt(0))
                    closeLine.GetObjectSnapPoints(snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds)
                    closeLine.Dispose()
                End If
            Catch ex As System.Exception
            End Try
        End Sub

        ''' <summary>
        ''' This overload is used where an insertion matrix applies, such as geometry nested in a
        ''' block reference. It follows the same segment logic and passes the matrix through to each
        ''' temporary line.
        ''' </summary>
        Public Overrides Sub GetObjectSnapPoints(entity As Entity, snapMode As ObjectSnapModes, gsSelectionMark As IntPtr, pickPoint As Point3d, lastPoint As Point3d, viewTransform As Matrix3d, snapPoints As Point3dCollection, geometryIds As IntegerCollection, insertionMat As Matrix3d)
            Try
                If Not TypeOf entity Is DatabaseServices.Polyline Then
                    MyBase.GetObjectSnapPoints(entity, snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds, insertionMat)
                    Exit Sub
                End If
                If entity.Id.IsNull Then
                    MyBase.GetObjectSnapPoints(entity, snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds, insertionMat)
                    Exit Sub
                End If
                Dim ply As DatabaseServices.Polyline = CType(entity, DatabaseServices.Polyline)
                For i As Integer = 0 To ply.NumberOfVertices - 2
                    Dim aLine As New Line(ply.GetPoint3dAt(i), ply.GetPoint3dAt(i + 1))
                    aLine.GetObjectSnapPoints(snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds, insertionMat)
                    aLine.Dispose()
                Next
                If ply.Closed AndAlso ply.NumberOfVertices > 2 Then
                    Dim closeLine As New Line(ply.GetPoint3dAt(ply.NumberOfVertices - 1), ply.GetPoint3dAt(0))
                    closeLine.GetObjectSnapPoints(snapMode, gsSelectionMark, pickPoint, lastPoint, viewTransform, snapPoints, geometryIds, insertionMat)
                    closeLine.Dispose()
                End If
            Catch ex As System.Exception
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Every override calls its base member unchanged, so explode, transform, drag and copy
    ''' behavior match the default.
    ''' </summary>
    Friend Class ConTransformOverrule
        Inherits TransformOverrule
        ''' <summary> Redefining transformed copies of this object
        ''' </summary>
        Public Sub New()
        End Sub

        Public Overrides Sub Explode(entity As Entity, entitySet As DBObjectCollection)
            MyBase.Explode(entity, entitySet)
        End Sub

        Public Overrides Sub TransformBy(entity As Entity, transform As Matrix3d)
            MyBase.TransformBy(entity, transform)
        End Sub

        Public Overrides Function CloneMeForDragging(entity As Entity) As Boolean
            Return MyBase.CloneMeForDragging(entity)
        End Function

        Public Overrides Function HideMeForDragging(entity As Entity) As Boolean
            Return MyBase.HideMeForDragging(entity)
        End Function

        Public Overrides Function GetTransformedCopy(entity As Entity, transform As Matrix3d) As Entity
            Return MyBase.GetTransformedCopy(entity, transform)
        End Function

    End Class

    ''' <summary>
    ''' Adjusting symbol genearted by Accessories List
    ''' </summary>
    Private Class HydSymbolGripOverrule
        Inherits GripOverrule

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Hides chosen grips of a block reference so the grips that sit on some attribute points
        ''' are not offered.
        ''' </summary>
        Public Overrides Sub GetGripPoints(entity As Entity, grips As GripDataCollection,
                                           curViewUnitSize As Double, gripSize As Integer,
                                           curViewDir As Vector3d, bitFlags As GetGripPointsFlags)
            Dim tagPts As Point3dCollection = New Point3dCollection
            ' The entity is converted implicitly to BlockReference, so the overrule is expected to
            ' apply only to block references.
            Dim blockRef As BlockReference = entity
            ' The transaction is opened on the active document's database only to read attributes.
            ' Committing it makes no changes.
            Using trans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
                Dim attCol As DatabaseServices.AttributeCollection = blockRef.AttributeCollection
                For Each attId As ObjectId In attCol
                    If Not attId.IsErased Then
                        Dim attRef As AttributeReference = trans.GetObject(attId, OpenMode.ForRead)
                        If Not attRef.IsErased Then
                            ' For an attribute with visible text, the Position grip is hidden for
                            ' ITEM#, ACCESSORYID-prefixed and PORT_NAME tags. The AlignmentPoint
                            ' grip is hidden for other single-line attributes. An attribute with
                            ' blank text has both points hidden.
                            If attRef.TextString.Trim <> String.Empty Then
                                ' Upper-casing the tag makes all three tag tests case-insensitive.
                                ' For example, "accessoryId2" matches the prefix test.
                                If attRef.Tag.ToUpperInvariant = "ITEM#" Or attRef.Tag.ToUpperInvariant.StartsWith("ACCESSORYID") Or attRef.Tag.ToUpperInvariant = "PORT_NAME" Then
                                    tagPts.Add(attRef.Position)
                                Else
                                    ' Multiline text attributes with other tags add no point, so
                                    ' their grips stay.
                                    If attRef.IsMTextAttribute = False Then
                                        tagPts.Add(attRef.AlignmentPoint)
                                    End If
                                End If
                            Else
                                tagPts.Add(attRef.Position)
                                tagPts.Add(attRef.AlignmentPoint)
                            End If
                        End If
                        attRef.Dispose()
                    End If
                Next
                trans.Commit()
            End Using
            ' Base grips are gathered only after the points to hide are known, so the removal pass
            ' can compare against them.
            MyBase.GetGripPoints(entity, grips, curViewUnitSize, gripSize, curViewDir, bitFlags)
            For i As Integer = 0 To tagPts.Count - 1
                For j As Integer = 0 To grips.Count - 1
                    ' A grip is removed only when its point equals a collected point within the
                    ' default geometric tolerance.
                    If grips(j).GripPoint.IsEqualTo(tagPts(i)) Then
                        ' Exit For is required because removing an item shifts the later indices.
                        ' It also means each collected point removes at most one grip, so two
                        ' attributes sharing a point remove two coinciding grips.
                        grips.Remove(grips(j))
                        Exit For
                    End If
                Next
            Next
        End Sub


    End Class

    Private Class HydBalloonGripOverrule
        Inherits GripOverrule

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The body is empty and the base is never called, so entities handled by this overrule
        ''' show no grips.
        ''' </summary>
        Public Overrides Sub GetGripPoints(entity As Entity, grips As GripDataCollection,
                                           curViewUnitSize As Double, gripSize As Integer,
                                           curViewDir As Vector3d, bitFlags As GetGripPointsFlags)

        End Sub



    End Class

End Class
