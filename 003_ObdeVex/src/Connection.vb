' Holds the state of one connection, which is drawn as a polyline, and edits that polyline. The
' state covers what each end of the connection is attached to and the points where other objects
' touch it. Callers first set the end attachment ids and fill the connected ids and points. Then,
' inside an OpenCloseTransaction, SaveConnection reopens the polyline by ObjectId, splices a
' semicircular hop in at each pair of jumper points and, when an end meets another connection,
' adds filled dots to model space. An id equal to either end's connection id is kept out of the
' connected sets, so the add methods depend on the end ids being set first. The two retract
' helpers measure where connected points sit along a segment or the polyline.
Imports System
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD_CommonFunction.PublicModule
Imports HyDrawJumpingReference

Public Class Connection
    Implements IDisposable

    ''' <summary>
    ''' Keyed by the touching object's ObjectId, so each object keeps one point and a later add
    ''' overwrites it; read back through FromConnect3DPoints and the retract helpers.
    ''' </summary>
    Private mvarConnectedStartPoints As Dictionary(Of ObjectId, Point3d)
    Private mvarConnectedEndPoints As Dictionary(Of ObjectId, Point3d)
    ''' <summary>
    ''' Handle and ObjectId of the polyline itself; SaveConnection opens the line through
    ''' ConObjectID, so it must be set before saving.
    ''' </summary>
    Private ConHandle As Handle
    Private ConObjectID As ObjectId
    Private acDocument As Document
    ''' <summary>
    ''' Flat list read in consecutive pairs by SaveConnection, each pair becoming one semicircular
    ''' hop; null or empty means no hops are added.
    ''' </summary>
    Private mvarJumperPoints As Point2dCollection

    ''' <summary>
    ''' Connected object ids with no duplicates, kept apart from the point dictionaries and never
    ''' holding either end's connection id.
    ''' </summary>
    Private mvarToConnectsId As ObjectIdCollection
    Private mvarFromConnectsId As ObjectIdCollection
    Private mvarStartContSymbolID As ObjectId
    Private mvarEndContSymbolID As ObjectId
    Private mvarStartContParentID As ObjectId
    Private mvarEndContParentID As ObjectId
    Private mvarStartContPortID As ObjectId
    Private mvarEndContPortID As ObjectId
    ''' <summary>
    ''' A null ObjectId here means that end is not attached to another connection; the isStart/isEnd
    ''' properties and the dot drawing test exactly this.
    ''' </summary>
    Private mvarStartContConnectionID As ObjectId
    Private mvarEndContConnectionID As ObjectId
    Private mvarEndConnectionPortType As String = String.Empty
    Private mvarStartConnectionPortType As String = String.Empty
    Private mvarStartConnectionType As String = String.Empty
    Private mvarEndConnectionType As String = String.Empty
    Private mvarStartConnectionApplicationType As String = String.Empty
    Private mvarEndConnectionApplicationType As String = String.Empty
    Private mvarEndPoint As Point3d
    Private mvarStartPoint As Point3d
    Private mvarConnectionType As String

    ''' <summary>
    ''' Both constructors allocate every collection, so the add and remove methods start from empty
    ''' sets rather than null.
    ''' </summary>
    Public Sub New(Doc As Document, SartPoint As Point3d, EndPoint As Point3d)
        acDocument = Doc
        mvarToConnectsId = New ObjectIdCollection()
        mvarFromConnectsId = New ObjectIdCollection()
        mvarConnectedStartPoints = New Dictionary(Of ObjectId, Point3d)
        mvarConnectedEndPoints = New Dictionary(Of ObjectId, Point3d)
        mvarEndPoint = EndPoint
        mvarStartPoint = SartPoint
    End Sub
    ''' <summary>
    ''' Leaves StartPoint and EndPoint at the default Point3d, the origin, until they are set.
    ''' </summary>
    Public Sub New(Doc As Document)
        acDocument = Doc
        mvarToConnectsId = New ObjectIdCollection()
        mvarFromConnectsId = New ObjectIdCollection()
        mvarConnectedStartPoints = New Dictionary(Of ObjectId, Point3d)
        mvarConnectedEndPoints = New Dictionary(Of ObjectId, Point3d)
    End Sub
    ''' <summary>
    ''' Builds a new collection on each call, skipping entries whose key has been erased, so callers
    ''' may add to the result without touching the stored dictionary.
    ''' </summary>
    Public ReadOnly Property FromConnect3DPoints() As Point3dCollection
        Get
            Dim acPnts As New Point3dCollection
            If mvarConnectedStartPoints IsNot Nothing Then
                For Each item As KeyValuePair(Of ObjectId, Point3d) In mvarConnectedStartPoints
                    If item.Key.IsErased = False Then
                        acPnts.Add(item.Value)
                    End If
                Next
            End If
            Return acPnts
        End Get
    End Property
    ''' <summary>
    ''' Returns the live dictionary, erased keys included; changes made by the caller alter this
    ''' object's state, and after Dispose it is Nothing.
    ''' </summary>
    Public ReadOnly Property FromConnectPoints() As Dictionary(Of ObjectId, Point3d)
        Get

            Return mvarConnectedStartPoints

        End Get
    End Property
    Public ReadOnly Property ToConnect3DPoints() As Point3dCollection
        Get
            Dim acPnts As New Point3dCollection
            If mvarConnectedEndPoints IsNot Nothing Then
                For Each item As KeyValuePair(Of ObjectId, Point3d) In mvarConnectedEndPoints
                    If item.Key.IsErased = False Then
                        acPnts.Add(item.Value)
                    End If
                Next
            End If
            Return acPnts
        End Get
    End Property
    Public ReadOnly Property ToConnectPoints() As Dictionary(Of ObjectId, Point3d)
        Get

            Return mvarConnectedEndPoints

        End Get
    End Property
    ''' <summary>
    ''' Adds or updates the point for ContID. Ids matching either end's connection id are ignored,
    ''' and any exception is swallowed, so a failed add leaves no trace.
    ''' </summary>
    Public Sub AddToConnectPoint(ContID As ObjectId, Point As Point3d)
        Try
            If mvarEndContConnectionID.Equals(ContID) = False And mvarStartContConnectionID.Equals(ContID) = False Then
                ' Dispose sets the dictionary to Nothing, so it is recreated here before use.
                If mvarConnectedEndPoints Is Nothing Then
                    mvarConnectedEndPoints = New Dictionary(Of ObjectId, Point3d)
                End If
                If mvarConnectedEndPoints.ContainsKey(ContID) = False Then
                    mvarConnectedEndPoints.Add(ContID, Point)
                Else
                    mvarConnectedEndPoints.Item(ContID) = Point
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Removing an id that is not present does nothing. Unlike RemoveFromConnectPoint, this call is
    ''' wrapped so an exception cannot escape.
    ''' </summary>
    Public Sub RemoveToConnectPoint(ContID As ObjectId)
        Try
            If mvarConnectedEndPoints.ContainsKey(ContID) Then
                mvarConnectedEndPoints.Remove(ContID)
            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Sub RemoveFromConnectPoint(ContID As ObjectId)
        If mvarConnectedStartPoints.ContainsKey(ContID) Then
            mvarConnectedStartPoints.Remove(ContID)
        End If

    End Sub
    Public Sub AddFromConnectPoint(ContID As ObjectId, Point As Point3d)
        Try
            If mvarEndContConnectionID.Equals(ContID) = False And mvarStartContConnectionID.Equals(ContID) = False Then
                If mvarConnectedStartPoints Is Nothing Then
                    mvarConnectedStartPoints = New Dictionary(Of ObjectId, Point3d)
                End If
                If mvarConnectedStartPoints.ContainsKey(ContID) = False Then
                    mvarConnectedStartPoints.Add(ContID, Point)
                Else
                    mvarConnectedStartPoints.Item(ContID) = Point
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The id is stored only when it is new and differs from both end connection ids; for example,
    ''' passing the current EndConnectedToConnectionID is a no-op.
    ''' </summary>
    Public Sub AddFromConnectID(ByVal value As ObjectId)
        Try
            If mvarFromConnectsId.Contains(value) = False And mvarEndContConnectionID.Equals(value) = False And mvarStartContConnectionID.Equals(value) = False Then
                mvarFromConnectsId.Add(value)
            End If
        Catch ex As Exception
            ' On any failure the collection is replaced with an empty one, so every id stored
            ' before is dropped.
            mvarFromConnectsId = New ObjectIdCollection()
        End Try

    End Sub
    Public Sub RemoveFromConnectID(ByVal value As ObjectId)
        Try
            If mvarFromConnectsId.Contains(value) Then
                mvarFromConnectsId.Remove(value)
            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Sub AddToConnectID(ByVal value As ObjectId)
        Try
            If mvarToConnectsId.Contains(value) = False And mvarEndContConnectionID.Equals(value) = False And mvarStartContConnectionID.Equals(value) = False Then
                mvarToConnectsId.Add(value)
            End If
        Catch ex As Exception
            mvarToConnectsId = New ObjectIdCollection()
        End Try


    End Sub
    Public Sub RemoveToConnectID(ByVal value As ObjectId)
        Try
            If mvarToConnectsId.Contains(value) Then
                mvarToConnectsId.Remove(value)
            End If
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Returns the stored collection itself, not a copy.
    ''' </summary>
    Public ReadOnly Property ToConnectsId() As ObjectIdCollection
        Get
            Return mvarToConnectsId
        End Get
    End Property
    Public ReadOnly Property FromConnectsId() As ObjectIdCollection
        Get
            Return mvarFromConnectsId
        End Get
    End Property
    ''' <summary>
    ''' Each is* property is true as soon as the matching id is not null; Dispose clears the ids,
    ''' which turns all four false.
    ''' </summary>
    Public ReadOnly Property isEndContsToConnection() As Boolean
        Get
            Return Not mvarEndContConnectionID.IsNull
        End Get
    End Property
    Public ReadOnly Property isEndContsToSymbol() As Boolean
        Get
            Return Not mvarEndContSymbolID.IsNull
        End Get
    End Property
    Public ReadOnly Property isStartContsToConnection() As Boolean
        Get
            Return Not mvarStartContConnectionID.IsNull
        End Get
    End Property
    Public ReadOnly Property isStartContsToSymbol() As Boolean
        Get
            Return Not mvarStartContSymbolID.IsNull
        End Get
    End Property
    Public Property EndConnectedToConnectionID() As ObjectId
        Get
            Return mvarEndContConnectionID
        End Get
        Set(ByVal value As ObjectId)
            mvarEndContConnectionID = value
        End Set
    End Property
    Public Property EndConnectedToSymbolID() As ObjectId
        Get
            Return mvarEndContSymbolID
        End Get
        Set(ByVal value As ObjectId)
            mvarEndContSymbolID = value
        End Set
    End Property
    ''' <summary>
    ''' Named Child but stored in the Parent field; the start-side property pairs with its Parent
    ''' field the same way.
    ''' </summary>
    Public Property EndConnectedToChildID() As ObjectId
        Get
            Return mvarEndContParentID
        End Get
        Set(ByVal value As ObjectId)
            mvarEndContParentID = value
        End Set
    End Property
    Public Property EndConnectedToPortID() As ObjectId
        Get
            Return mvarEndContPortID
        End Get
        Set(ByVal value As ObjectId)
            mvarEndContPortID = value
        End Set
    End Property
    Public Property StartConnectedToConnectionID() As ObjectId
        Get
            Return mvarStartContConnectionID
        End Get
        Set(ByVal value As ObjectId)
            mvarStartContConnectionID = value
        End Set
    End Property
    Public Property StartConnectedToSymbolID() As ObjectId
        Get
            Return mvarStartContSymbolID
        End Get
        Set(ByVal value As ObjectId)
            mvarStartContSymbolID = value
        End Set
    End Property
    Public Property StartConnectedToChildID() As ObjectId
        Get
            Return mvarStartContParentID
        End Get
        Set(ByVal value As ObjectId)
            mvarStartContParentID = value
        End Set
    End Property
    Public Property StartConnectedToPortID() As ObjectId
        Get
            Return mvarStartContPortID
        End Get
        Set(ByVal value As ObjectId)
            mvarStartContPortID = value
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps the caller's collection reference, so later changes the caller makes to it
    ''' are seen by SaveConnection.
    ''' </summary>
    Public Property JumperPoints() As Point2dCollection
        Get
            Return mvarJumperPoints
        End Get
        Set(ByVal value As Point2dCollection)
            mvarJumperPoints = Nothing
            mvarJumperPoints = value
        End Set
    End Property
    Public Property ObjectId() As ObjectId
        Get
            Return ConObjectID
        End Get
        Set(ByVal value As ObjectId)
            ConObjectID = value
        End Set
    End Property
    Public Property Handle() As Handle
        Get
            Return ConHandle
        End Get
        Set(ByVal value As Handle)
            ConHandle = value
        End Set
    End Property
    Public Property Document() As Document
        Get
            Return acDocument
        End Get
        Set(ByVal value As Document)
            acDocument = value
        End Set
    End Property
    Public Property StartPortType() As String
        Get
            Return mvarStartConnectionPortType
        End Get
        Set(ByVal value As String)
            mvarStartConnectionPortType = value
        End Set
    End Property
    Public Property EndPortType() As String
        Get
            Return mvarEndConnectionPortType
        End Get
        Set(value As String)
            mvarEndConnectionPortType = value
        End Set
    End Property
    Public Property EndPortConnectionType() As String
        Get
            Return mvarEndConnectionType
        End Get
        Set(value As String)
            mvarEndConnectionType = value
        End Set
    End Property
    Public Property StartPortConnectionType() As String
        Get
            Return mvarStartConnectionType
        End Get
        Set(value As String)
            mvarStartConnectionType = value
        End Set
    End Property
    Public Property StartPortApplicationType() As String
        Get
            Return mvarStartConnectionApplicationType
        End Get
        Set(value As String)
            mvarStartConnectionApplicationType = value
        End Set
    End Property
    Public Property EndPortApplicationType() As String
        Get
            Return mvarEndConnectionApplicationType
        End Get
        Set(value As String)
            mvarEndConnectionApplicationType = value
        End Set
    End Property
    Public Property StartPoint As Point3d
        Get
            Return mvarStartPoint
        End Get
        Set(value As Point3d)
            mvarStartPoint = value
        End Set
    End Property
    Public Property EndPoint As Point3d
        Get
            Return mvarEndPoint
        End Get
        Set(value As Point3d)
            mvarEndPoint = value
        End Set
    End Property
    Public Property ConnectionType As String
        Get
            Return mvarConnectionType
        End Get
        Set(value As String)
            mvarConnectionType = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the index of the first vertex, before the last one, that equals pt within the
    ''' default tolerance.
    ''' </summary>
    Private Function GetVertexIndexToRemove(acPline As Polyline, pt As Point2d) As Integer
        For i As Integer = 0 To acPline.NumberOfVertices - 2
            If pt.IsEqualTo(acPline.GetPoint2dAt(i)) Then
                Return i
            End If
        Next
    End Function
    ''' <summary>
    ''' Finds the segment that pt lies on, within 0.01 drawing units, and returns the index of that
    ''' segment's end vertex, which is where a new vertex must go to fall inside that segment. For
    ''' example, a point on the segment from vertex 2 to vertex 3 returns 3.
    ''' </summary>
    Private Function GetVertexIndexToAdd(acPline As Polyline, pt As Point2d) As Integer
        Dim acPOI As Point3d = New Point3d(pt.X, pt.Y, 0)
        For i As Integer = 0 To acPline.NumberOfVertices - 2
            ' A temporary Line gives GetClosestPointTo for one straight segment; Using disposes it
            ' on every pass.
            Using segment As Line = New Line(acPline.GetPoint3dAt(i), acPline.GetPoint3dAt(i + 1))
                If segment.GetClosestPointTo(acPOI, False).DistanceTo(acPOI) < 0.01 Then
                    Return i + 1
                End If
            End Using
        Next
    End Function
    ''' <summary>
    ''' Opens the polyline read-only and upgrades only when hops are added. Any exception anywhere
    ''' is swallowed, so a failed save leaves no error for the caller.
    ''' </summary>
    Public Sub SaveConnection(acTrans As OpenCloseTransaction, ConDotRadius As Double)
        Try
            Dim ConLine As Polyline = acTrans.GetObject(ConObjectID, OpenMode.ForRead)
            If mvarJumperPoints IsNot Nothing Then
                If mvarJumperPoints.Count > 0 Then
                    ConLine.UpgradeOpen()
                    ' Runs before the vertex search, so the indexes below come from the line as
                    ' this call leaves it.
                    RemoveColinearLines(ConLine)
                    Dim index As Integer = 0
                    ' Each pass inserts two vertices, so the segment search runs again per pair
                    ' against the line as it now stands.
                    For i As Integer = 0 To mvarJumperPoints.Count - 1 Step 2
                        Dim newPoint1 As Point2d = mvarJumperPoints.Item(i)
                        Dim newPoint2 As Point2d = mvarJumperPoints.Item(i + 1)
                        ' The returned index is the end vertex of the segment holding newPoint1;
                        ' index - 1 is that segment's start, used to order the pair.
                        index = GetVertexIndexToAdd(ConLine, newPoint1)

                        Dim preVertex As Point2d = ConLine.GetPoint2dAt(index - 1)
                        ' The point nearer the segment's start goes first. A bulge of -1 from A to
                        ' B and a bulge of 1 from B to A trace the same semicircle, so the hop
                        ' bulges to the same side whichever order the pair was given in.
                        If preVertex.GetDistanceTo(newPoint1) < preVertex.GetDistanceTo(newPoint2) Then
                            ConLine.AddVertexAt(index, newPoint1, 0.0, 0.0, 0.0)
                            ConLine.AddVertexAt(index + 1, newPoint2, 0.0, 0.0, 0.0)
                            ConLine.SetBulgeAt(index, -1)
                        Else
                            ConLine.AddVertexAt(index, newPoint2, 0.0, 0.0, 0.0)
                            ConLine.AddVertexAt(index + 1, newPoint1, 0.0, 0.0, 0.0)
                            ConLine.SetBulgeAt(index, 1)
                        End If

                    Next
                    ' Marks the changed geometry for redisplay before the line returns to read
                    ' mode, so the inserted arcs are drawn.
                    ConLine.RecordGraphicsModified(False)
                    ConLine.DowngradeOpen()
                End If
            End If
            ' Dots are drawn only at ends attached to another connection; ends attached to symbols
            ' get none.
            If isStartContsToConnection Or isEndContsToConnection Then
                InsertConnectionDots(acTrans, ConLine, ConDotRadius)
            End If
            ConLine.Dispose()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Dots are always appended to model space. If the line sits inside a block, which is checked
    ''' with IsParentASubSystem and GetParentBlockForConnection, its end points are first mapped
    ''' through that block's BlockTransform so the dot lands where the end appears in model space.
    ''' </summary>
    Private Sub InsertConnectionDots(ByVal acTrans As OpenCloseTransaction, ConLine As Polyline, ConDotRadius As Double)
        Try
            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)
            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim ConPoint3d As Point3d = Nothing
            Try
                ' The OwnerId check comes first, so the parent lookups run only for a line that
                ' has an owner.
                If ConLine.OwnerId.IsNull = False AndAlso IsParentASubSystem(ConLine.Id, acTrans) = True Then
                    Dim blk As BlockReference = GetParentBlockForConnection(ConLine.Id, acTrans)
                    If blk IsNot Nothing Then
                        ' When the parent block is missing or fails IsValidSymbol, no dot is drawn
                        ' for either end.
                        If IsValidSymbol(blk) = True Then
                            If isStartContsToConnection Then
                                ConPoint3d = ConLine.StartPoint.TransformBy(blk.BlockTransform)
                                AddConnectionDot(acBlkTblRec, acTrans, ConPoint3d, ConDotRadius, ConLine.Handle.Value.ToString)
                            End If
                            If isEndContsToConnection Then
                                ConPoint3d = ConLine.EndPoint.TransformBy(blk.BlockTransform)
                                AddConnectionDot(acBlkTblRec, acTrans, ConPoint3d, ConDotRadius, ConLine.Handle.Value.ToString)
                            End If
                        End If
                    End If
                Else
                    If isStartContsToConnection Then
                        ConPoint3d = ConLine.StartPoint
                        AddConnectionDot(acBlkTblRec, acTrans, ConPoint3d, ConDotRadius, ConLine.Handle.Value.ToString)
                    End If
                    If isEndContsToConnection Then
                        ConPoint3d = ConLine.EndPoint
                        AddConnectionDot(acBlkTblRec, acTrans, ConPoint3d, ConDotRadius, ConLine.Handle.Value.ToString)
                    End If
                End If
            Catch ex As Exception
                ' If the block path throws, dots are placed at the untransformed end points
                ' instead.
                If isStartContsToConnection Then
                    ConPoint3d = ConLine.StartPoint
                    AddConnectionDot(acBlkTblRec, acTrans, ConPoint3d, ConDotRadius, ConLine.Handle.Value.ToString)
                End If
                If isEndContsToConnection Then
                    ConPoint3d = ConLine.EndPoint
                    AddConnectionDot(acBlkTblRec, acTrans, ConPoint3d, ConDotRadius, ConLine.Handle.Value.ToString)
                End If
            End Try


            ' Model space was opened for write only to append the dots, so it is downgraded before
            ' it is disposed.
            acBlkTblRec.DowngradeOpen()
            acBlkTblRec.Dispose()
            acBlkTbl.Dispose()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Draws a filled disk as a closed two-vertex polyline with bulge 1 on each vertex and constant
    ''' width ConDotRadius. For radius 2 at (10,5), the vertices are (9,5) and (11,5), the
    ''' centreline is a circle of radius 1, and the width of 2 fills it from the centre out to
    ''' radius 2.
    ''' </summary>
    Private Sub AddConnectionDot(ByVal acModelSpaceBlkTblRec As BlockTableRecord, ByVal acTrans As OpenCloseTransaction, ByVal acPoint As Point3d, ConDotRadius As Double, handleValue As String)
        Dim vertices As Point2dCollection = New Point2dCollection

        vertices.Add(New Point2d(acPoint.X - ConDotRadius / 2, acPoint.Y))
        vertices.Add(New Point2d(acPoint.X + ConDotRadius / 2, acPoint.Y))

        Dim acPoly As Polyline = New Polyline(2)
        acPoly.AddVertexAt(0, vertices(0), 1, ConDotRadius, ConDotRadius)
        acPoly.AddVertexAt(1, vertices(1), 1, ConDotRadius, ConDotRadius)
        ' Closing the polyline adds the second semicircle from vertex 1 back to vertex 0; without
        ' it only half the disk would be drawn.
        acPoly.Closed = True
        acPoly.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.None, 0)
        acPoly.Linetype = "Continuous"
        acModelSpaceBlkTblRec.AppendEntity(acPoly)
        acTrans.AddNewlyCreatedDBObject(acPoly, True)
        ' The application name must be registered before XData that names it can be set on the
        ' entity.
        RegisterApplication(acTrans, "HyDrawConDot")

        ' The XData stores the connection polyline's handle as text, which ties each dot to the
        ' line it belongs to.
        Dim rb As ResultBuffer = New ResultBuffer
        rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "HyDrawConDot"))
        rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, handleValue))

        acPoly.XData = rb
        acPoly.Dispose()
    End Sub
    ''' <summary>
    ''' Looks for the connected point, from either set, that lies exactly on Segment nearest its
    ''' start. If one is found, it sets ContPoint and RetractDist to that point's distance from the
    ''' start and returns False; otherwise it returns True and leaves both untouched. For example,
    ''' on a segment of length 10 with points at 3 and 7, ContPoint is the point at 3, RetractDist
    ''' is 3, and the result is False.
    ''' </summary>
    Public Function CanSegmentRetractFreely(ByRef ContPoint As Point3d, ByRef RetractDist As Double, ByVal Segment As Line) As Boolean
        Dim acPnt3D As Point3d
        Dim CurrentDist As Double = Segment.Length
        For Each acPnt3D In FromConnect3DPoints
            Dim acPnt3DOnCurve As Point3d = Segment.GetClosestPointTo(acPnt3D, False)
            ' A point counts only if projecting it onto the segment gives the same point within
            ' tolerance, which means it lies on the segment.
            If acPnt3DOnCurve.IsEqualTo(acPnt3D) Then
                ' The comparison is strict, so a point exactly at the segment's end point, at the
                ' full length, never counts as blocking.
                If acPnt3DOnCurve.DistanceTo(Segment.StartPoint) < CurrentDist Then
                    CurrentDist = acPnt3DOnCurve.DistanceTo(Segment.StartPoint)
                    ContPoint = acPnt3D
                End If

            End If
        Next
        For Each acPnt3D In ToConnect3DPoints
            Dim acPnt3DOnCurve As Point3d = Segment.GetClosestPointTo(acPnt3D, False)
            If acPnt3DOnCurve.IsEqualTo(acPnt3D) Then
                If acPnt3DOnCurve.DistanceTo(Segment.StartPoint) < CurrentDist Then
                    CurrentDist = acPnt3DOnCurve.DistanceTo(Segment.StartPoint)
                    ContPoint = acPnt3D

                End If

            End If
        Next
        If CurrentDist.Equals(Segment.Length) Then
            Return True

        Else
            RetractDist = CurrentDist
            Return False
        End If

    End Function
    ''' <summary>
    ''' Finds the last segment, by index, that holds a connected point, inserts a new vertex
    ''' Clearance away from that point and returns the updated PivotPointVertex and PivotPoint
    ''' through ByRef. ConLine must be open for write, because a vertex may be added.
    ''' </summary>
    Public Function IsPivotPointBeforeRetractPoint(ConLine As Polyline, isStartPoint As Boolean, Clearance As Double, ByRef PivotPointVertex As Integer, ByRef PivotPoint As Point3d) As Boolean
        Dim vertex As Integer = 0
        Dim contPoint3D As New Point3d
        Dim acPnt3D As Point3d
        If isStartPoint = True Then
            vertex = PivotPointVertex
        Else
            vertex = 0
        End If
        ' FromConnect3DPoints returns a new collection, so adding the To points here merges the
        ' two sets without changing the stored dictionaries.
        Dim acPnt3Ds As Point3dCollection = Me.FromConnect3DPoints
        For Each acPnt3D In Me.ToConnect3DPoints
            acPnt3Ds.Add(acPnt3D)
        Next
        ' Every segment is scanned and a later match overwrites an earlier one, so vertex ends at
        ' the highest segment index that holds a point.
        For i As Integer = 0 To ConLine.NumberOfVertices - 2
            Dim Segment As Line = New Line(ConLine.GetPoint3dAt(i), ConLine.GetPoint3dAt(i + 1))
            Dim CurrentDist As Double = Segment.Length

            For Each acPnt3D In acPnt3Ds
                Dim acPnt3DOnCurve As Point3d = Segment.GetClosestPointTo(acPnt3D, False)
                If acPnt3DOnCurve.IsEqualTo(acPnt3D) Then
                    vertex = i
                    contPoint3D = acPnt3DOnCurve

                End If
                ' When working from the end, only the first point in the merged set is tested
                ' against each segment.
                If isStartPoint = False Then
                    Exit For
                End If
            Next
            Segment.Dispose()
        Next
        ' Start mode: if no point is found, vertex keeps its starting value of PivotPointVertex
        ' and the result is True. A match on an earlier segment moves the pivot back toward the
        ' start.
        If isStartPoint = True Then
            If vertex >= PivotPointVertex Then
                Return True
            Else
                PivotPointVertex = vertex
                PivotPoint = contPoint3D
                ' The direction points from the connected point back to the start vertex of its
                ' segment. For example, a point on segment 1 with Clearance 0.5 gives a pivot 0.5
                ' before it, inserted as vertex 2, and PivotPointVertex returns as 2.
                Dim Dir As Vector3d = PivotPoint.GetVectorTo(ConLine.GetPoint3dAt(PivotPointVertex)).GetNormal
                PivotPointVertex = PivotPointVertex + 1
                PivotPoint = PivotPoint.TransformBy(Matrix3d.Displacement(Dir.MultiplyBy(Clearance)))
                ' The shifted point is snapped back onto the polyline before it becomes a vertex,
                ' so the line's shape does not change.
                PivotPoint = ConLine.GetClosestPointTo(PivotPoint, False)
                ConLine.AddVertexAt(PivotPointVertex, New Point2d(PivotPoint.X, PivotPoint.Y), 0, 0, 0)

                Return False
            End If

        Else
            ' End mode: vertex starts at 0, so with no match this returns True only when
            ' PivotPointVertex is 0 or below.
            If vertex >= PivotPointVertex Then
                PivotPointVertex = vertex + 1
                PivotPoint = contPoint3D
                ' Here the direction points toward the segment's end vertex, so the new pivot lies
                ' Clearance beyond the connected point and is inserted at vertex + 1.
                Dim Dir As Vector3d = PivotPoint.GetVectorTo(ConLine.GetPoint3dAt(PivotPointVertex)).GetNormal
                PivotPoint = PivotPoint.TransformBy(Matrix3d.Displacement(Dir.MultiplyBy(Clearance)))
                PivotPoint = ConLine.GetClosestPointTo(PivotPoint, False)
                ConLine.AddVertexAt(PivotPointVertex, New Point2d(PivotPoint.X, PivotPoint.Y), 0, 0, 0)

                Return True
            Else
                Return False
            End If

        End If


    End Function


#Region " IDisposable Support "
    Private disposedValue As Boolean                     ' To detect redundant calls
    ''' <summary>
    ''' The id collections are disposed only on an explicit Dispose. The fields are cleared on every
    ''' first call, and disposedValue makes any later call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Me.mvarToConnectsId.Dispose()
                    Me.mvarFromConnectsId.Dispose()
                Catch ex As Exception

                End Try

            End If
            Try
                ' Setting the ids to Nothing makes them null ObjectIds, so every is*Conts*
                ' property reports False afterwards.
                Me.mvarStartContSymbolID = Nothing
                Me.mvarEndContSymbolID = Nothing
                Me.mvarStartContPortID = Nothing
                Me.mvarEndContPortID = Nothing
                Me.mvarStartContConnectionID = Nothing
                Me.mvarEndContConnectionID = Nothing
                ' The dictionaries become Nothing; only the two add-point methods recreate them,
                ' and the read properties then return empty results or Nothing.
                mvarConnectedStartPoints = Nothing
                mvarConnectedEndPoints = Nothing
                Me.mvarJumperPoints = Nothing
                ConHandle = Nothing
                ConObjectID = Nothing
            Catch ex As Exception

            End Try

        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
