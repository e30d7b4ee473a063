' Moves connection end symbols onto their polyline ends and keeps each connection polyline's
' vertices consistent with whether its ends attach to symbols. UpdatedJumpingReference reads the
' line's connection data first and then moves the start and end block references. Each block is
' shifted so that a point on its extents, chosen by alignment and inset by half the width of a
' nested Port block, lands on the matching polyline end. UpdatedModifiedConenction copies the
' polyline's end points into the stored Connection, passes the polyline to UpdatedConenctedLines,
' and then adds or removes a duplicated first or last vertex. Each of these two runs inside its
' own OpenCloseTransaction and aborts it on any exception. The private helpers snap a disc block
' onto a polyline and merge connected line IDs into a regeneration list.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Imports ZalviNex.Tools
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD.Colors
Imports VB = Microsoft.VisualBasic
Imports Autodesk.AutoCAD.Runtime
Imports ZalviNex_PIDtools

Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Application

Partial Public Class Connections

#Region "Next"

    Friend Sub UpdatedJumpingReference(LineID As ObjectId)
        Dim lineStartPoint As New Point3d(0, 0, 0)
        Dim lineEndPoint As New Point3d(0, 0, 0)
        ' Half the width of a Port block nested in the symbol, used to inset the anchor point; it
        ' stays 0 when the symbol holds no Port.
        Dim ConnDisk As Double = 0

        Using tr As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try

                ' Called before any StartPoint or EndPoint member is read below, because every
                ' branch that follows depends on those values.
                ReadConnectionXData(tr, LineID)
                Dim acPline As Polyline = tr.GetObject(LineID, OpenMode.ForRead)
                ' The start symbol is moved only when the name matches "STARTPOINT" exactly, case
                ' included; otherwise the start is left alone.
                If StartPointName = "STARTPOINT" Then
                    Dim startPointBlockReference As BlockReference = PublicFunctions.GetEntityFromHandle(tr, StartPointHandle)
                    Dim btr As BlockTableRecord = tr.GetObject(startPointBlockReference.BlockTableRecord, OpenMode.ForRead)
                    ' Scans the symbol's block definition for nested block references named Port,
                    ' compared without regard to case. A dynamic block is named by its dynamic
                    ' definition rather than its anonymous block. If there are several Ports, the
                    ' last one enumerated sets ConnDisk.
                    Dim enumerator = btr.GetEnumerator()
                    While enumerator.MoveNext()
                        Dim entity = tr.GetObject(enumerator.Current, OpenMode.ForRead)
                        Dim blockEntity As BlockReference = TryCast(entity, BlockReference)
                        Dim EntityName As String = ""

                        If blockEntity IsNot Nothing Then
                            Dim obj As DBObject = tr.GetObject(entity.ObjectId, OpenMode.ForRead)
                            If (TypeOf obj Is BlockReference) Then
                                Dim br As BlockReference = obj
                                If br.IsDynamicBlock Then
                                    Dim btrec As BlockTableRecord = tr.GetObject(br.DynamicBlockTableRecord, OpenMode.ForRead)
                                    EntityName = btrec.Name
                                Else
                                    EntityName = br.Name
                                End If
                                If (EntityName.ToUpperInvariant.Equals("Port".ToUpperInvariant)) Then
                                    Dim MaxPoint As Point3d = br.GeometryExtentsBestFit.MaxPoint
                                    Dim MinPoint As Point3d = br.GeometryExtentsBestFit.MinPoint
                                    ' For example, a Port whose best-fit extents run from X 3 to X
                                    ' 5 gives ConnDisk 1.
                                    ConnDisk = (MaxPoint.X - MinPoint.X) / 2
                                End If
                            End If
                        End If
                    End While
                    lineStartPoint = acPline.StartPoint
                    Dim PLinePoint As Point3d = lineStartPoint
                    ' Alignment picks which point of the symbol's extents is brought onto the line
                    ' start. The match ignores case, and any value other than the four handled
                    ' here leaves the symbol where it is.
                    If StartPointAlignment.ToUpperInvariant = "LEFT" Then
                        Dim MaxPoint As Point3d = startPointBlockReference.GeometryExtentsBestFit.MaxPoint
                        Dim MinPoint As Point3d = startPointBlockReference.GeometryExtentsBestFit.MinPoint
                        ' LEFT uses the right edge inset by ConnDisk, at mid height. With extents
                        ' (0,0)-(10,4) and ConnDisk 1 this gives (9,2,0); a line start of (20,5)
                        ' then gives a displacement of (11,3).
                        Dim NewLocation As New Point3d(MaxPoint.X - ConnDisk, (MaxPoint.Y + MinPoint.Y) / 2, 0)
                        ' The displacement runs from the anchor to the line point, so the whole
                        ' symbol moves by that offset. The anchor's Z is forced to 0, so a line
                        ' start with a non-zero Z also shifts the symbol in Z.
                        Dim vec As Matrix3d = Matrix3d.Displacement(NewLocation.GetVectorTo(PLinePoint))
                        startPointBlockReference.UpgradeOpen()

                        startPointBlockReference.TransformBy(vec)

                    ElseIf StartPointAlignment.ToUpperInvariant = "RIGHT" Then
                        Dim MaxPoint As Point3d = startPointBlockReference.GeometryExtentsBestFit.MaxPoint
                        Dim MinPoint As Point3d = startPointBlockReference.GeometryExtentsBestFit.MinPoint
                        ' RIGHT uses the left edge exactly, at mid height; ConnDisk is not applied
                        ' here.
                        Dim NewLocation As New Point3d(MinPoint.X, (MaxPoint.Y + MinPoint.Y) / 2, 0)
                        Dim vec As Matrix3d = Matrix3d.Displacement(NewLocation.GetVectorTo(PLinePoint))
                        startPointBlockReference.UpgradeOpen()

                        startPointBlockReference.TransformBy(vec)
                    ElseIf StartPointAlignment.ToUpperInvariant = "TOP" Then
                        Dim MaxPoint As Point3d = startPointBlockReference.GeometryExtentsBestFit.MaxPoint
                        Dim MinPoint As Point3d = startPointBlockReference.GeometryExtentsBestFit.MinPoint
                        ' TOP uses the horizontal middle, with the bottom edge raised by ConnDisk.
                        Dim NewLocation As New Point3d((MinPoint.X + MaxPoint.X) / 2, MinPoint.Y + ConnDisk, 0)
                        Dim vec As Matrix3d = Matrix3d.Displacement(NewLocation.GetVectorTo(PLinePoint))
                        startPointBlockReference.UpgradeOpen()

                        startPointBlockReference.TransformBy(vec)
                    ElseIf StartPointAlignment.ToUpperInvariant = "BOTTOM" Then
                        Dim MaxPoint As Point3d = startPointBlockReference.GeometryExtentsBestFit.MaxPoint
                        Dim MinPoint As Point3d = startPointBlockReference.GeometryExtentsBestFit.MinPoint
                        ' BOTTOM uses the horizontal middle, with the top edge lowered by
                        ' ConnDisk.
                        Dim NewLocation As New Point3d((MinPoint.X + MaxPoint.X) / 2, MaxPoint.Y - ConnDisk, 0)
                        Dim vec As Matrix3d = Matrix3d.Displacement(NewLocation.GetVectorTo(PLinePoint))
                        startPointBlockReference.UpgradeOpen()

                        startPointBlockReference.TransformBy(vec)
                    End If
                    startPointBlockReference.Dispose()
                    acDocument.Editor.Regen()
                End If
                ' ConnDisk is reset here. If the end symbol holds no Port, it stays 0 and the
                ' value found for the start symbol is not used.
                ConnDisk = 0
                If EndPointName = "ENDPOINT" Then
                    ' Same steps as for the start, mirrored for the end symbol, using the
                    ' polyline's EndPoint and EndPointAlignment.
                    Dim endPointBlockReference As BlockReference = PublicFunctions.GetEntityFromHandle(tr, EndPointHandle.ToString)
                    Dim btr1 As BlockTableRecord = tr.GetObject(endPointBlockReference.BlockTableRecord, OpenMode.ForRead)
                    Dim enumerator1 = btr1.GetEnumerator()
                    While enumerator1.MoveNext()
                        Dim entity = tr.GetObject(enumerator1.Current, OpenMode.ForRead)
                        Dim blockEntity As BlockReference = TryCast(entity, BlockReference)
                        Dim EntityName As String = ""
                        If blockEntity IsNot Nothing Then
                            Dim obj As DBObject = tr.GetObject(entity.ObjectId, OpenMode.ForRead)
                            If (TypeOf obj Is BlockReference) Then
                                Dim br As BlockReference = obj
                                If br.IsDynamicBlock Then
                                    Dim btrec As BlockTableRecord = tr.GetObject(br.DynamicBlockTableRecord, OpenMode.ForRead)
                                    EntityName = btrec.Name
                                Else
                                    EntityName = br.Name
                                End If
                                ' The ConnDisk found here applies only to the end symbol's anchor
                                ' below.
                                If (EntityName.ToUpperInvariant.Equals("Port".ToUpperInvariant)) Then
                                    Dim MaxPoint As Point3d = br.GeometryExtentsBestFit.MaxPoint
                                    Dim MinPoint As Point3d = br.GeometryExtentsBestFit.MinPoint
                                    ConnDisk = (MaxPoint.X - MinPoint.X) / 2
                                End If
                            End If
                        End If
                    End While
                    lineEndPoint = acPline.EndPoint
                    Dim PLinePoint As Point3d = lineEndPoint
                    If EndPointAlignment.ToUpperInvariant = "LEFT" Then
                        Dim MaxPoint As Point3d = endPointBlockReference.GeometryExtentsBestFit.MaxPoint
                        Dim MinPoint As Point3d = endPointBlockReference.GeometryExtentsBestFit.MinPoint
                        Dim NewLocation As New Point3d(MaxPoint.X - ConnDisk, (MaxPoint.Y + MinPoint.Y) / 2, 0)
                        Dim vec As Matrix3d = Matrix3d.Displacement(NewLocation.GetVectorTo(PLinePoint))
                        endPointBlockReference.UpgradeOpen()

                        endPointBlockReference.TransformBy(vec)

                    ElseIf EndPointAlignment.ToUpperInvariant = "RIGHT" Then
                        Dim MaxPoint As Point3d = endPointBlockReference.GeometryExtentsBestFit.MaxPoint
                        Dim MinPoint As Point3d = endPointBlockReference.GeometryExtentsBestFit.MinPoint
                        Dim NewLocation As New Point3d(MinPoint.X, (MaxPoint.Y + MinPoint.Y) / 2, 0)
                        Dim vec As Matrix3d = Matrix3d.Displacement(NewLocation.GetVectorTo(PLinePoint))
                        endPointBlockReference.UpgradeOpen()

                        endPointBlockReference.TransformBy(vec)

                    ElseIf EndPointAlignment.ToUpperInvariant = "TOP" Then
                        Dim MaxPoint As Point3d = endPointBlockReference.GeometryExtentsBestFit.MaxPoint
                        Dim MinPoint As Point3d = endPointBlockReference.GeometryExtentsBestFit.MinPoint
                        Dim NewLocation As New Point3d((MinPoint.X + MaxPoint.X) / 2, MinPoint.Y + ConnDisk, 0)
                        Dim vec As Matrix3d = Matrix3d.Displacement(NewLocation.GetVectorTo(PLinePoint))
                        endPointBlockReference.UpgradeOpen()

                        endPointBlockReference.TransformBy(vec)
                    ElseIf EndPointAlignment.ToUpperInvariant = "BOTTOM" Then
                        Dim MaxPoint As Point3d = endPointBlockReference.GeometryExtentsBestFit.MaxPoint
                        Dim MinPoint As Point3d = endPointBlockReference.GeometryExtentsBestFit.MinPoint
                        Dim NewLocation As New Point3d((MinPoint.X + MaxPoint.X) / 2, MaxPoint.Y - ConnDisk, 0)
                        Dim vec As Matrix3d = Matrix3d.Displacement(NewLocation.GetVectorTo(PLinePoint))
                        endPointBlockReference.UpgradeOpen()

                        endPointBlockReference.TransformBy(vec)
                    End If
                    endPointBlockReference.Dispose()

                    acDocument.Editor.Regen()
                End If

                ' Committed only after both ends are processed, so both symbol moves are saved
                ' together.
                tr.Commit()

            Catch
                ' Any exception, for example from a failed handle lookup, also cancels a start
                ' symbol move already made in this transaction.
                tr.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Syncs the stored Connection with the polyline and normalises the duplicated end vertices
    ''' that mark symbol-connected ends.
    ''' </summary>
    Friend Sub UpdatedModifiedConenction(LineID As ObjectId)
        Using tr As OpenCloseTransaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartOpenCloseTransaction()
            Try

                Dim acPline As Polyline = tr.GetObject(LineID, OpenMode.ForRead)
                ' The connection is looked up by the polyline's ObjectId.
                Dim con As Connection = ConnectionsCollection(LineID)
                con.StartPoint = acPline.StartPoint
                con.EndPoint = acPline.EndPoint
                ' Runs before the vertex edits below, so it receives the polyline as it was before
                ' any end vertex is added or removed.
                UpdatedConenctedLines(acPline)

                acPline.UpgradeOpen()
                ' A symbol-connected start is marked by a first vertex repeated at index 1. For
                ' example, (0,0),(5,0) becomes (0,0),(0,0),(5,0); a start that is not connected
                ' has such a repeat removed. These reads need at least two vertices.
                If con.isStartContsToSymbol Then
                    If Not acPline.GetPoint2dAt(0).Equals(acPline.GetPoint2dAt(1)) Then
                        acPline.AddVertexAt(0, acPline.GetPoint2dAt(0), 0, 0, 0)
                    End If
                Else
                    If acPline.GetPoint2dAt(0).Equals(acPline.GetPoint2dAt(1)) Then
                        acPline.RemoveVertexAt(0)
                    End If
                End If


                ' This check runs after the start edit, so NumberOfVertices already counts any
                ' vertex added or removed there. If both ends connect, (0,0),(5,0) ends up as
                ' (0,0),(0,0),(5,0),(5,0).
                If con.isEndContsToSymbol Then
                    If Not acPline.GetPoint2dAt(acPline.NumberOfVertices - 1).Equals(acPline.GetPoint2dAt(acPline.NumberOfVertices - 2)) Then
                        acPline.AddVertexAt(acPline.NumberOfVertices, acPline.GetPoint2dAt(acPline.NumberOfVertices - 1), 0, 0, 0)
                    End If
                Else
                    If acPline.GetPoint2dAt(acPline.NumberOfVertices - 1).Equals(acPline.GetPoint2dAt(acPline.NumberOfVertices - 2)) Then
                        acPline.RemoveVertexAt(acPline.NumberOfVertices - 1)
                    End If
                End If

                ' Returned to read mode before it is disposed and the transaction is committed.
                acPline.DowngradeOpen()

                acPline.Dispose()

                tr.Commit()

            Catch
                tr.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Moves the disc block so that its insertion point sits on the nearest point of the polyline.
    ''' </summary>
    Private Sub UpdateOrificeDisk(ByRef OrificeDisc As BlockReference, PortLocation As Point3d, acPline As Polyline)
        Dim loc As Point3d = OrificeDisc.Position
        ' Passing False finds the closest point on the polyline itself, not on an extension past
        ' its ends.
        Dim closest As Point3d = acPline.GetClosestPointTo(loc, False)

        ' The disc must already be open within a transaction; it is opened for write only for the
        ' move and then left read-only again.
        OrificeDisc.UpgradeOpen()
        OrificeDisc.TransformBy(Matrix3d.Displacement(OrificeDisc.Position.GetVectorTo(closest)))

        OrificeDisc.DowngradeOpen()
    End Sub
#Region "Jumping"

    ''' <summary>
    ''' Adds the connections returned by GetConnectedConnectionInfo for this polyline to the
    ''' regeneration list.
    ''' </summary>
    Private Sub AddConnectionToRegenForJumper(dbObj As Polyline, ByRef ConnectionsToRegenerate As ObjectIdCollection)


        Dim ConnectedConnectionswithJumpingreference As ObjectIdCollection
        ConnectedConnectionswithJumpingreference = GetConnectedConnectionInfo(dbObj)

        ' When the list is Nothing, the connected IDs are still fetched but nothing is added.
        If ConnectionsToRegenerate IsNot Nothing Then
            For Each LineID As ObjectId In ConnectedConnectionswithJumpingreference
                ' The Contains check keeps each ID only once, even when several polylines report
                ' the same connection.
                If Not ConnectionsToRegenerate.Contains(LineID) Then
                    ConnectionsToRegenerate.Add(LineID)
                End If
            Next
        End If
    End Sub

#End Region
#End Region

End Class
