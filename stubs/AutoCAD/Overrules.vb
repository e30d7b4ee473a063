' Stand-in for the CAD host's grip, object snap and transform overrules
' (Autodesk.AutoCAD.DatabaseServices). Entity's own methods look up the overrule that applies
' (Overrule.FindOverrule) and call it; each base method here does the entity's own work.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum ObjectSnapModes
        ModeEnd = 1
        ModeMid = 2
        ModeCenter = 3
        ModeNode = 4
        ModeQuad = 5
        ModeIntersection = 6
        ModeIns = 7
        ModePerpendicular = 8
        ModeTangent = 9
        ModeNear = 10
    End Enum

    <Flags>
    Public Enum GetGripPointsFlags
        GripPointsOnly = 1
        CheckMultiFunctionalGrips = 2
    End Enum

    <Flags>
    Public Enum MoveGripPointsFlags
        Polar = 1
        Osnapped = 2
    End Enum

    Public Enum GripStatus
        GripStart = 0
        GripEnd = 1
        GripAbort = 2
        Stretch = 3
        Move = 4
        Rotate = 5
        Scale = 6
        Mirror = 7
        DimFocusChanged = 8
        PopupMenu = 9
        GripsDone = 10
        GripsToBeDeleted = 11
    End Enum

    Public Class GripData
        Private mvarPoint As Point3d
        Public Property GripPoint As Point3d
            Get
                Return mvarPoint
            End Get
            Set(value As Point3d)
                mvarPoint = value
            End Set
        End Property
    End Class

    Public Class GripDataCollection
        Inherits GeCollection(Of GripData)
    End Class

    ''' <summary>Path to a (nested) entity picked on screen: the containers first, the entity last.</summary>
    Public Class FullSubentityPath
        Private mvarIds As ObjectId()
        ''' <summary>
        ''' subentId is dropped here, whereas the library's path keeps the subentity id beside the
        ''' object ids.
        ''' </summary>
        Public Sub New(ByVal ids As ObjectId(), ByVal subentId As Object)
            mvarIds = ids
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return CType(mvarIds.Clone(), ObjectId())
        End Function
    End Class

    Public MustInherit Class GripOverrule
        Inherits Overrule
        Public Overridable Sub GetGripPoints(ByVal entity As Entity, ByVal gripPoints As Point3dCollection, ByVal snapModes As IntegerCollection, ByVal geometryIds As IntegerCollection)
            entity.SubGetGripPoints(gripPoints)
        End Sub
        Public Overridable Sub GetGripPoints(ByVal entity As Entity, ByVal grips As GripDataCollection, ByVal curViewUnitSize As Double, ByVal gripSize As Integer, ByVal curViewDir As Vector3d, ByVal bitFlags As GetGripPointsFlags)
            entity.SubGetGripPoints(grips)
        End Sub
        ''' <summary>
        ''' Stretch points are taken to be the grip points here, whereas the library asks the entity
        ''' for its own stretch points, which can differ.
        ''' </summary>
        Public Overridable Sub GetStretchPoints(ByVal entity As Entity, ByVal stretchPoints As Point3dCollection)
            entity.SubGetGripPoints(stretchPoints)
        End Sub
        Public Overridable Sub MoveGripPointsAt(ByVal entity As Entity, ByVal indices As IntegerCollection, ByVal offset As Vector3d)
            entity.SubMoveGripPointsAt(indices, offset)
        End Sub
        Public Overridable Sub MoveGripPointsAt(ByVal entity As Entity, ByVal grips As GripDataCollection, ByVal offset As Vector3d, ByVal bitFlags As MoveGripPointsFlags)
            entity.SubMoveGripPointsAt(grips, offset)
        End Sub
        Public Overridable Sub MoveStretchPointsAt(ByVal entity As Entity, ByVal indices As IntegerCollection, ByVal offset As Vector3d)
            entity.SubMoveGripPointsAt(indices, offset)
        End Sub
        Public Overridable Sub OnGripStatusChanged(ByVal entity As Entity, ByVal status As GripStatus)
        End Sub
    End Class

    Public MustInherit Class OsnapOverrule
        Inherits Overrule
        ''' <summary>
        ''' gsSelectionMark, viewTransform and geometryIds are ignored, so geometryIds comes back
        ''' unfilled.
        ''' </summary>
        Public Overridable Sub GetObjectSnapPoints(ByVal entity As Entity, ByVal snapMode As ObjectSnapModes, ByVal gsSelectionMark As IntPtr, ByVal pickPoint As Point3d, ByVal lastPoint As Point3d, ByVal viewTransform As Matrix3d, ByVal snapPoints As Point3dCollection, ByVal geometryIds As IntegerCollection)
            entity.SubGetObjectSnapPoints(snapMode, pickPoint, lastPoint, snapPoints)
        End Sub
        Public Overridable Sub GetObjectSnapPoints(ByVal entity As Entity, ByVal snapMode As ObjectSnapModes, ByVal gsSelectionMark As IntPtr, ByVal pickPoint As Point3d, ByVal lastPoint As Point3d, ByVal viewTransform As Matrix3d, ByVal snapPoints As Point3dCollection, ByVal geometryIds As IntegerCollection, ByVal insertionMat As Matrix3d)
            entity.OwnTransformedCopy(insertionMat).SubGetObjectSnapPoints(snapMode, pickPoint, lastPoint, snapPoints)
        End Sub
    End Class

    Public MustInherit Class TransformOverrule
        Inherits Overrule
        Public Overridable Sub Explode(ByVal entity As Entity, ByVal entitySet As DBObjectCollection)
            entity.SubExplode(entitySet)
        End Sub
        Public Overridable Sub TransformBy(ByVal entity As Entity, ByVal transform As Matrix3d)
            entity.SubTransformBy(transform)
        End Sub
        Public Overridable Function CloneMeForDragging(ByVal entity As Entity) As Boolean
            Return True
        End Function
        Public Overridable Function HideMeForDragging(ByVal entity As Entity) As Boolean
            Return True
        End Function
        Public Overridable Function GetTransformedCopy(ByVal entity As Entity, ByVal transform As Matrix3d) As Entity
            Return entity.OwnTransformedCopy(transform)
        End Function
    End Class

End Namespace
