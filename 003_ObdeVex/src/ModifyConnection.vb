' Interactive editing commands for connection polylines in the AutoCAD drawing. They reset a
' connection to right angles, stretch one segment with a drag jig, copy appearance and data from
' one connection to others, and merge touching connections of the same type into one polyline.
' Each command takes the active document, gets its polylines from the pick set or a prompt, and
' edits them inside a document lock and a transaction that is aborted on any exception. Merging
' runs through MergeConnections, which pairs selected connections and hands each pair to JoinLine;
' IsConnectionDotPresent and MorethanTwoConnectionsAtPoint refuse joins at occupied ends. The
' stretch path calls GetStartVertexOfStretchLine, StretchPolyLineJig, NotLetConnectionsOverlap and
' ReConnectForStretch in that order.
Imports System.Data.OleDb
Imports System.Data
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports System.Runtime.InteropServices

''' <summary>
''' The helpers built in the constructor are shared by all commands of an instance, while the
''' document is re-read into acDocument by every public entry point.
''' </summary>
Public Class ModifyConnection
    ''' <summary>
    ''' Each public entry point reassigns this from the active document. Private helpers such as
    ''' SelectPolygonCrossing read it, so they must run after an entry point has set it.
    ''' </summary>
    Dim acDocument As Document
    Private oResManager As New VestLocalization.ResManager
    ''' <summary>
    ''' Settings read from the drawing's stored data in the constructor. They supply the unit system
    ''' and the line spacing used for the overlap clearance. Methods that need them reload them
    ''' lazily when this is Nothing.
    ''' </summary>
    Dim ObjSettingsutility As HyDrawCAD2024_Utility.Settings = Nothing
    Dim objutility As HyDrawCAD2024_Utility.CUtility = Nothing
    Dim objhydrawunits As HyDrawCAD2024_Utility.HyDrawUnits = Nothing
    Dim objsymbolprop As HyDrawCAD_InsertSymbol.SymbolProperty = Nothing
    ''' <summary>
    ''' A separately constructed Settings object, distinct from ObjSettingsutility. AddDisplayText
    ''' takes its display text size from this one, not from the object read from the drawing.
    ''' </summary>
    Dim ObjSetting As HyDrawCAD2024_Utility.Settings = Nothing

    ''' <summary>
    ''' Builds the helpers for the document active at construction. The symbol property helper
    ''' receives the utility, settings and units objects created just above, so it must be created
    ''' last.
    ''' </summary>
    Public Sub New()
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        objhydrawunits = New HyDrawCAD2024_Utility.HyDrawUnits(acDocument, False)
        objutility = New HyDrawCAD2024_Utility.CUtility
        ObjSetting = New HyDrawCAD2024_Utility.Settings
        objsymbolprop = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
    End Sub

    ''' <summary>
    ''' Straightens one picked connection. The geometry passes run in a fixed order on the
    ''' write-opened polyline. RemoveAndAddVertexResetCon then uses the connection record's end
    ''' states to fix the end vertices. Any exception aborts the transaction and leaves the polyline
    ''' as it was.
    ''' </summary>
    <CommandMethod("ResetCon")>
    Public Sub ChangeToRightAngleConnection()
        If CheckLicense() = False Then Return
        ' Re-read here because the document captured by the constructor may no longer be the
        ' active one when the command runs.
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim LineID As ObjectId
        If SelectAConnection(acDocument, LineID, "") Then
            Using acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, "Edit Connection", "Edit Connection", False)
                Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                    Try
                        ' DirectCast throws if the picked object is not a Polyline; the Catch then
                        ' aborts the transaction.
                        Dim acPLine As Polyline = DirectCast(acTrans.GetObject(LineID, OpenMode.ForWrite), Polyline)
                        ChangeConnectionToRightAngle(acPLine)
                        RemoveArcsFromPolyLine(acPLine)
                        ' RemoveAndAddVertexResetCon compares vertex 0 with vertex 1 and the last
                        ' vertex with the one before it, so it must run after these passes have
                        ' settled the vertex list.
                        RemoveColinearLines(acPLine)
                        ' The connection record tells which ends are linked to a symbol or to
                        ' another connection. The vertex helper below decides from those flags,
                        ' not from the geometry.
                        Dim ContData As Connection = ConnectionsManager.GetConnection(acDocument, LineID)
                        RemoveAndAddVertexResetCon(acPLine, ContData)
                        ContData.Dispose()
                        acPLine.Dispose()
                        acTrans.Commit()
                    Catch ex As System.Exception
                        acTrans.Abort()
                    End Try
                End Using
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Runs SmartCon on one picked connection inside a single transaction. Unlike ResetCon it has
    ''' no license check and takes no explicit document lock. An exception aborts the transaction
    ''' and keeps the polyline unchanged.
    ''' </summary>
    <CommandMethod("SmartCon")>
    Public Sub SmartConBackUP()
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim LineID As ObjectId
        If SelectAConnection(acDocument, LineID, "") Then
            Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Try
                    Dim polyline As Polyline = DirectCast(acTrans.GetObject(LineID, OpenMode.ForWrite), Polyline)
                    ' The same loop cut that a line gets after its symbol moves.
                    SmartCon(polyline)
                    acTrans.Commit()
                Catch ex As System.Exception
                    acTrans.Abort()
                End Try
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Variant of ResetCon for a known polyline id, with no prompt and no license check. It
    ''' finishes with RemoveDuplicateEndVertexAtLineToLineCon, which only removes zero-length end
    ''' segments at connection-linked ends. It never adds the duplicate symbol-end vertex that the
    ''' command version adds.
    ''' </summary>
    Public Sub ChangeToRightAngleConnection(ByVal LineId As ObjectId)
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Using acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, "Edit Connection", "Edit Connection", False)
            Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Try
                    Dim acPLine As Polyline = DirectCast(acTrans.GetObject(LineId, OpenMode.ForWrite), Polyline)
                    ChangeConnectionToRightAngle(acPLine)
                    RemoveArcsFromPolyLine(acPLine)
                    RemoveColinearLines(acPLine)
                    Dim ContData As Connection = ConnectionsManager.GetConnection(acDocument, LineId)
                    RemoveDuplicateEndVertexAtLineToLineCon(acPLine, ContData)
                    ContData.Dispose()
                    acPLine.Dispose()
                    acTrans.Commit()
                Catch ex As System.Exception
                    acTrans.Abort()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Moves one segment of a connection sideways. GetStartVertexOfStretchLine finds the picked
    ''' segment, StretchPolyLineJig drags it perpendicular to itself, and NotLetConnectionsOverlap
    ''' nudges it off neighbouring connections before it is written back. Afterwards the polyline is
    ''' right-angled, colinear vertices are merged, and a dragged end segment is re-attached to the
    ''' connection it touched. Labels and the design note icon are moved by the same offset. Any
    ''' exception, even one outside the edit transaction, ends the command silently.
    ''' </summary>
    <CommandMethod("StretchCon", CommandFlags.UsePickSet)>
    Public Sub StretchConnection()
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim LineID As ObjectId
        Dim selPoint As Point3d
        Dim boolPresetSelection As Boolean
        Dim StartPoint As Point2d
        Dim EndPoint As Point2d
        Try
            boolPresetSelection = False
            ' A connection already in the pick set is used first, and the prompt runs only when
            ' none is preselected. Both paths fill selPoint, which later decides which segment is
            ' dragged.
            boolPresetSelection = getActiveSelectedConnection(acDocument, selPoint, LineID)
            If boolPresetSelection = False Then
                boolPresetSelection = SelectAConnection(acDocument, LineID, selPoint, "")
            End If
            If boolPresetSelection Then
                ' nVertex is the index of the dragged segment's first vertex. StartPoint and
                ' EndPoint receive that segment's two vertices.
                Dim nVertex As Integer = GetStartVertexOfStretchLine(LineID, selPoint, StartPoint, EndPoint)
                Dim stretchJig As New StretchPolyLineJig(StartPoint, EndPoint, selPoint)
                Dim jigStatus As PromptStatus = stretchJig.Run()

                ' On Cancel or any other non-OK drag status the drawing is not touched.
                If jigStatus = PromptStatus.OK Then
                    ' The pre-drag points are kept because the overlap direction and the label
                    ' displacement are both measured from them.
                    Dim oldstartpt = StartPoint
                    Dim oldendpt = EndPoint

                    StartPoint = stretchJig.NewStartPoint
                    EndPoint = stretchJig.NewEndPoint
                    'Code to change the conneciton for required vertex
                    Dim overlapping As Boolean = NotLetConnectionsOverlap(oldstartpt, oldendpt, StartPoint, EndPoint, LineID)
                    If overlapping = True Then
                        acDocument.Editor.WriteMessage("Overlapping with another connection")
                    End If
                    Using acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, "Stretch Connection", "Stretch Connection", False)
                        Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                            Try
                                Dim acPLine As Polyline = DirectCast(acTrans.GetObject(LineID, OpenMode.ForWrite), Polyline)
                                ' A polyline without a connection record gets one registered from
                                ' its current end points, so the end-state checks below always
                                ' have a record to read.
                                Dim ContData As Connection = ConnectionsManager.GetConnection(acDocument, LineID)
                                If ContData Is Nothing Then
                                    ConnectionsManager.AddConnection(acDocument, LineID, acPLine.StartPoint, acPLine.EndPoint)
                                    ContData = ConnectionsManager.GetConnection(acDocument, LineID)
                                End If
                                ' May drop or add a duplicate end vertex. When it adds one at the
                                ' start, it moves nVertex to 1 so that nVertex still names the
                                ' dragged segment.
                                RemoveOrAddDuplicateVertexForStretch(acPLine, ContData, nVertex)
                                Dim selVect As Vector2d = acPLine.GetPoint2dAt(nVertex).GetVectorTo(acPLine.GetPoint2dAt(nVertex + 1)).GetNormal
                                ' An axis-aligned segment is moved by replacing its two vertices.
                                ' Any other segment keeps its vertices and gets the new points
                                ' inserted between them, so an original segment A-B becomes A, S,
                                ' E, B.
                                If selVect.IsParallelTo(Autodesk.AutoCAD.Geometry.Vector2d.XAxis) _
                                    Or selVect.IsParallelTo(Autodesk.AutoCAD.Geometry.Vector2d.YAxis) Then
                                    acPLine.SetPointAt(nVertex, StartPoint)
                                    acPLine.SetPointAt(nVertex + 1, EndPoint)
                                Else
                                    ' When the new start differs, it is inserted after the segment
                                    ' start and nVertex advances. The next test then compares
                                    ' against the original segment end, which now sits at nVertex
                                    ' + 1.
                                    If acPLine.GetPoint2dAt(nVertex).IsEqualTo(StartPoint) = False Then
                                        acPLine.AddVertexAt(nVertex + 1, StartPoint, 0, 0, 0)
                                        nVertex = nVertex + 1
                                    End If
                                    If acPLine.GetPoint2dAt(nVertex + 1).IsEqualTo(EndPoint) = False Then
                                        acPLine.AddVertexAt(nVertex + 1, EndPoint, 0, 0, 0)
                                    End If
                                End If
                                ChangeConnectionToRightAngle(acPLine)
                                RemoveColinearLines(acPLine)
                                ' Only polyline ends that belong to the dragged segment are
                                ' re-attached: the last segment re-attaches the end and segment 0
                                ' the start. For a single-segment polyline both conditions hold,
                                ' so both ends are re-attached.
                                If nVertex = acPLine.NumberOfVertices - 2 Then ReConnectForStretch(acTrans, acPLine, ContData, False)
                                If nVertex = 0 Then ReConnectForStretch(acTrans, acPLine, ContData, True)

                                'Relocate the display data labels and the design note icon
                                Dim ContProps As ConnectionProperties = New ConnectionProperties(acDocument)
                                ' The offset runs from the old start to the new start, so labels
                                ' follow the drag plus any overlap shift. For example, old start
                                ' (0,0) and new start (0,7) give a displacement of (0,7).
                                Dim translationPt As Point3d = New Point3d(oldstartpt.X, oldstartpt.Y, 0)
                                Dim newPoint As Point3d = New Point3d(StartPoint.X, StartPoint.Y, 0)
                                Dim mat3d As Matrix3d = Matrix3d.Displacement(translationPt.GetVectorTo(newPoint))
                                ContProps.UpdateLocationDisplayText(acPLine, acTrans, mat3d, True, True, Nothing)
                                HyDrawCAD_DesignNote.HelperClass.RelocateDesignNoteIcon(acTrans, acPLine, mat3d, False, Nothing)

                                ' The polyline is downgraded to read before commit, because the
                                ' label helpers above needed it open for write.
                                acPLine.DowngradeOpen()
                                acPLine.Dispose()
                                acTrans.Commit()
                            Catch ex As System.Exception
                                acTrans.Abort()
                            End Try
                        End Using
                    End Using
                End If
                stretchJig = Nothing
            End If
        Catch ex As System.Exception

        End Try


    End Sub
    ''' <summary>
    ''' Returns the ids of lightweight polylines with xdata under the filtered application name that
    ''' cross a rectangle. The rectangle is the segment's bounding box grown by Clearance on every
    ''' side, closed by repeating the first corner. For Start (0,0), End (10,0) and Clearance 0.5
    ''' the corners are (-0.5,-0.5), (10.5,-0.5), (10.5,0.5) and (-0.5,0.5). A selection status
    ''' other than OK, including an empty result, returns an empty collection.
    ''' </summary>
    Private Function SelectPolygonCrossing(ByVal StartPoint As Point2d, ByVal EndPoint As Point2d, ByVal Clearance As Double) As ObjectIdCollection
        Dim Distance As Double = Clearance
        Dim minX As Double = 0.0
        Dim minY As Double = 0.0
        Dim maxX As Double = 0.0
        Dim maxY As Double = 0.0
        ' Min and max are sorted so the rectangle is the same whichever way the segment runs.
        If StartPoint.X > EndPoint.X Then
            minX = EndPoint.X
            maxX = StartPoint.X
        Else
            minX = StartPoint.X
            maxX = EndPoint.X
        End If
        If StartPoint.Y > EndPoint.Y Then
            minY = EndPoint.Y
            maxY = StartPoint.Y
        Else
            minY = StartPoint.Y
            maxY = EndPoint.Y
        End If
        Dim acEditor As Editor = acDocument.Editor
        Dim SelectedConnectorsCol As New ObjectIdCollection
        Dim P1 As Point3d = New Point3d(minX - Distance, minY - Distance, 0)
        Dim P2 As Point3d = New Point3d(maxX + Distance, minY - Distance, 0)
        Dim P3 As Point3d = New Point3d(maxX + Distance, maxY + Distance, 0)
        Dim P4 As Point3d = New Point3d(minX - Distance, maxY + Distance, 0)
        Dim P5 As Point3d = New Point3d(minX - Distance, minY - Distance, 0)
        Dim pts As Point3dCollection = New Point3dCollection()
        pts.Add(P1)
        pts.Add(P2)
        pts.Add(P3)
        pts.Add(P4)
        pts.Add(P5)
        Dim Loopcount As Integer = 0
        Dim PromptSelectionResult As PromptSelectionResult = Nothing
        ' Set up a selection filter
        Dim filterList(1) As TypedValue
        ' Both filter entries must match: the entity type must be LWPOLYLINE and the entity must
        ' carry xdata registered under this application name.
        filterList(0) = New TypedValue(CInt(DxfCode.Start), "LWPOLYLINE")
        filterList(1) = New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "VESTHyDraw")
        Dim selectionFilter As New SelectionFilter(filterList)

        PromptSelectionResult = acEditor.SelectCrossingPolygon(pts, selectionFilter)
        If PromptSelectionResult.Status = PromptStatus.OK Then
            Dim SSet As SelectionSet = PromptSelectionResult.Value
            For Each id As ObjectId In SSet.GetObjectIds()
                SelectedConnectorsCol.Add(id)
            Next
        End If
        Return SelectedConnectorsCol
    End Function
    ''' <summary>
    ''' Shifts a dragged segment away from each other connection that overlaps it, one line spacing
    ''' per overlap, and returns True if any shift was made. The shift direction is worked out from
    ''' how the segment moved relative to its original position. startPoint and endPoint are ByRef,
    ''' so the caller receives the adjusted points.
    ''' </summary>
    Private Function NotLetConnectionsOverlap(initialStartPoint As Point2d, initialEndPoint As Point2d, ByRef startPoint As Point2d, ByRef endPoint As Point2d, OriginalConnecioObjID As ObjectId)
        Dim Direction As String = Nothing
        Dim IsConnectionSwitched As Boolean = False
        'Adjust start and end points based on clearance line direction and connection line direction
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        Dim DistBWLines As Double
        Dim selectionclearance As Double
        ' Feet drawings use the inch spacing and other drawings the millimetre spacing. The box
        ' reaches slightly beyond one spacing (0.02 or 0.5 more), so a connection lying exactly
        ' one spacing away still crosses it.
        If ObjSettingsutility.DrawingUnit = HyDrawCAD2024_Utility.Settings.EnumUnitType.Feet Then
            DistBWLines = ObjSettingsutility.DistanceBwLinesIN
            selectionclearance = ObjSettingsutility.DistanceBwLinesIN + 0.02
        Else
            DistBWLines = ObjSettingsutility.DistanceBwLinesMM
            selectionclearance = ObjSettingsutility.DistanceBwLinesMM + 0.5
        End If
        ' Direction is set only when the original segment is exactly horizontal or vertical.
        ' Example: original Y = 10 and new Y = 15 give 10 - 15 = -5 < 0.2, so the direction is
        ' BOTTOMTOTOP and an overlap shifts both points down by the spacing. A difference of
        ' exactly 0.2, or a sloped segment, leaves Direction as Nothing, and overlaps then shift
        ' nothing.
        If initialStartPoint.Y = initialEndPoint.Y Then
            If initialStartPoint.Y - startPoint.Y < 0.2 Then
                Direction = "BOTTOMTOTOP"
            ElseIf initialStartPoint.Y - startPoint.Y > 0.2 Then
                Direction = "TOPTOBOTTOM"
            End If
        ElseIf initialStartPoint.X = initialEndPoint.X Then
            If initialStartPoint.X - startPoint.X < 0.2 Then
                Direction = "LEFTTORIGHT"
            ElseIf initialStartPoint.X - startPoint.X > 0.2 Then
                Direction = "RIGHTTLEFT"
            End If
        End If
        ' Temporary two-vertex polyline standing for the moved segment. It is tested against each
        ' candidate and updated after every shift, and it is never added to the database.
        Dim polyline As Polyline = New Polyline(2)
        polyline.AddVertexAt(0, startPoint, 0, 0, 0)
        polyline.AddVertexAt(1, endPoint, 0, 0, 0)
        Dim ObjColl As ObjectIdCollection = New ObjectIdCollection
        ObjColl = SelectPolygonCrossing(startPoint, endPoint, selectionclearance)
        Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Try
                ' The dragged connection always crosses its own box, so it is removed before
                ' testing.
                ObjColl.Remove(OriginalConnecioObjID)
                For i As Integer = ObjColl.Count - 1 To 0 Step -1
                    Dim reftPline As Polyline = acTrans.GetObject(ObjColl(i), OpenMode.ForRead)
                    'check for overlapping connections and move the line accordingly preventing overlapping
                    If CheckForOverlappingConnectionsForStretch(polyline, reftPline, acTrans, ObjSettingsutility, OriginalConnecioObjID) Then
                        ' BOTTOMTOTOP and TOPTOBOTTOM shift along Y, while LEFTTORIGHT and
                        ' RIGHTTLEFT shift along X. Each pushes the segment back against its
                        ' direction of travel.
                        If Direction = "BOTTOMTOTOP" Then
                            startPoint = New Point2d(startPoint.X, startPoint.Y - DistBWLines)
                            endPoint = New Point2d(endPoint.X, endPoint.Y - DistBWLines)
                            IsConnectionSwitched = True
                        ElseIf Direction = "TOPTOBOTTOM" Then
                            startPoint = New Point2d(startPoint.X, startPoint.Y + DistBWLines)
                            endPoint = New Point2d(endPoint.X, endPoint.Y + DistBWLines)
                            IsConnectionSwitched = True
                        ElseIf Direction = "LEFTTORIGHT" Then
                            startPoint = New Point2d(startPoint.X - DistBWLines, startPoint.Y)
                            endPoint = New Point2d(endPoint.X - DistBWLines, endPoint.Y)
                            IsConnectionSwitched = True
                        ElseIf Direction = "RIGHTTLEFT" Then
                            startPoint = New Point2d(startPoint.X + DistBWLines, startPoint.Y)
                            endPoint = New Point2d(endPoint.X + DistBWLines, endPoint.Y)
                            IsConnectionSwitched = True
                        End If

                        ' After a hit the overlapping candidate is dropped and i is set to the new
                        ' Count. Next then steps i to Count - 1, so the scan restarts from the end
                        ' and every remaining candidate is rechecked against the shifted segment.
                        ' Each candidate can cause at most one shift, so the loop ends after at
                        ' most the initial number of candidates.
                        ObjColl.RemoveAt(i)
                        i = ObjColl.Count
                        polyline.SetPointAt(0, startPoint)
                        polyline.SetPointAt(1, endPoint)
                    End If

                Next
                acTrans.Commit()
            Catch ex As System.Exception
                acTrans.Abort()
            End Try
        End Using
        Return IsConnectionSwitched
    End Function
    ''' <summary>
    ''' Copies a source connection's appearance and data to destination connections picked one after
    ''' another. The destination prompt repeats until a pick fails or is cancelled. Each destination
    ''' gets its own lock and transaction, so a failure aborts only that destination.
    ''' </summary>
    <CommandMethod("MatchConProp", CommandFlags.UsePickSet)>
    Public Sub MatchConnectionProps()
        If CheckLicense() = False Then Return
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ConProp As New ConnectionProperties(acDocument)
        Dim FrLineID As ObjectId
        Dim CurrConnection As HyDrawSystem.Connection
        Dim boolPresetSelection As Boolean = False
        Dim selPoint As Point3d
        boolPresetSelection = getActiveSelectedConnection(acDocument, selPoint, FrLineID)
        If boolPresetSelection = False Then
            boolPresetSelection = SelectAConnection(acDocument, FrLineID, oResManager.GetString("SelectSourceConnection"))
        End If
        If boolPresetSelection Then
            Dim boolFirstSuccess As Boolean = False
            Dim ToLineID As ObjectId
            ' boolFirstSuccess becomes True only when SelectAConnection returns False, which is
            ' the loop's only exit.
            Do Until boolFirstSuccess
                If SelectAConnection(acDocument, ToLineID, oResManager.GetString("SelectDestinationConnection")) Then
                    Using acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, "Match Connection", "Match Connection", False)
                        Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                            Try
                                Dim acFrPLine As Polyline = DirectCast(acTrans.GetObject(FrLineID, OpenMode.ForRead), Polyline)
                                Dim acToPLine As Polyline = DirectCast(acTrans.GetObject(ToLineID, OpenMode.ForWrite), Polyline)
                                ' Entity display settings are copied directly, and connection data
                                ' follows through CopyProperties.
                                acToPLine.ColorIndex = acFrPLine.ColorIndex
                                acToPLine.Layer = acFrPLine.Layer
                                acToPLine.Linetype = acFrPLine.Linetype
                                acToPLine.LinetypeScale = acFrPLine.LinetypeScale
                                acToPLine.LineWeight = acFrPLine.LineWeight
                                ConProp.CopyProperties(acTrans, acFrPLine, acToPLine)


                                ' A fresh connection object is filled from the source, not the
                                ' destination. Its values and its ItemID are then applied to the
                                ' destination's display text.
                                CurrConnection = New HyDrawSystem.Connection
                                ConProp.ReadData(acFrPLine, CurrConnection)
                                Dim resbuff As ResultBuffer
                                ' The source's DisplayProperty xrecord data, when present, is
                                ' written into the destination's extension dictionary, so both
                                ' connections list the same display properties.
                                resbuff = GetXRecordDataDisplayProperty(acTrans, acFrPLine)
                                'Update displaytextname in source polyline which is equal to destination
                                Dim dbDictionary As DBDictionary = DirectCast(acTrans.GetObject(acToPLine.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                                If Not resbuff = Nothing Then
                                    SaveDisplayPropertiesInDestination(acToPLine, resbuff, acTrans, dbDictionary)
                                End If

                                ' Display text is created only where the destination has no usable
                                ' text. Values and visibility are then refreshed from the source
                                ' data.
                                AddDisplayText(acToPLine, ConProp)
                                ConProp.UpdateAllDisplayPropertyValue(CurrConnection, acToPLine.ObjectId)
                                ConProp.ShowHideDisplayText(acToPLine, CurrConnection.InternalProperties.Item("ItemID"), True)

                                HyDrawCAD_ObjectsManager.HyDrawObjectsManager.UpdateActiveHyDrawSystem(acToPLine.ObjectId, Nothing, Nothing)
                                acToPLine.DowngradeOpen()
                                acToPLine.Dispose()
                                acToPLine.Dispose()
                                acTrans.Commit()
                            Catch ex As System.Exception
                                acTrans.Abort()
                            End Try
                        End Using
                    End Using
                Else
                    boolFirstSuccess = True
                End If
            Loop
        End If
        CurrConnection = Nothing
    End Sub
    ''' <summary>
    ''' Creates display text for every configured display property when the polyline has no usable
    ''' text. Text is added when the stored handle resolves to a null id, an erased object, or
    ''' anything other than MText. Each row passes TextHeight * (i + 1), so a text size of 2.5 with
    ''' three rows gives 2.5, 5.0 and 7.5. Column 1 of the row is the property handed on.
    ''' </summary>
    Private Sub AddDisplayText(ByRef ToPLine As Polyline, ByVal ContProps As ConnectionProperties)
        If ObjSetting Is Nothing Then ObjSetting = New HyDrawCAD2024_Utility.Settings
        Dim TextHeight As Double = ObjSetting.DisplayTextSize
        Dim DataIntf As HyDrawCAD_DataInterface.ConnectionLineData = New HyDrawCAD_DataInterface.ConnectionLineData
        Dim Datatable As DataTable = DataIntf.GetConnectionDisplayProperties()

        ' Created lazily so that this method also works when the constructor's helper was cleared.
        If objsymbolprop Is Nothing Then objsymbolprop = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
        ' A missing or empty table adds nothing.
        If Datatable Is Nothing = False Then
            If Datatable.Rows.Count > 0 Then
                For i = 0 To Datatable.Rows.Count - 1
                    Dim DoesTextExists As String = GetDisplayTextHandle(ToPLine)
                    Dim IdObject As ObjectId = GetObjectIDFromHandle(DoesTextExists)
                    ' Visibility is looked up per property, so each text can be created hidden or
                    ' shown.
                    Dim IsVisible As Boolean = objsymbolprop.CheckConnectionDisplayPropertyVisiblity(Datatable.Rows(i)(1))
                    If IdObject.IsNull = True OrElse IdObject.IsErased = True OrElse Not IdObject.ObjectClass.DxfName.ToLowerInvariant = "mtext" Then
                        ContProps.AddConnectionDisplayProperties(ToPLine.ObjectId, Datatable.Rows(i)(1), TextHeight * (i + 1), Nothing, IsVisible, "", False, DataIntf)
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes resbuff into the DisplayProperty xrecord of extensionDict. It replaces the data of an
    ''' existing entry, or creates the entry when GetAt throws because the key is absent. The
    ''' transaction starts while the caller's is still open, so it is nested, and an abort by the
    ''' caller also undoes this write.
    ''' </summary>
    Sub SaveDisplayPropertiesInDestination(ByRef ToLine As Polyline, ByVal resbuff As ResultBuffer, ByVal oTrans1 As Transaction, ByVal extensionDict As DBDictionary)
        Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
        ' RegisterApplication is given the new transaction before its Using block, so the
        ' registration shares that transaction's commit or abort.
        RegisterApplication(acTrans, "DisplayProperty")
        Using acTrans
            Try
                Dim oxrecord As Xrecord
                ' GetAt throws for a missing key. That exception, or any other in this block,
                ' leads to the Catch, which builds a new record.
                Try
                    Dim Objectid As ObjectId = extensionDict.GetAt("DisplayProperty")
                    oxrecord = DirectCast(acTrans.GetObject(Objectid, OpenMode.ForRead), Xrecord)
                    oxrecord.UpgradeOpen()
                    oxrecord.Data = resbuff
                    oxrecord.DowngradeOpen()
                Catch ex As System.Exception
                    ' The dictionary is upgraded only around SetAt, and the new record is attached
                    ' before AddNewlyCreatedDBObject registers it with the transaction.
                    oxrecord = New Xrecord
                    oxrecord.Data = resbuff
                    extensionDict.UpgradeOpen()
                    extensionDict.SetAt("DisplayProperty", oxrecord)
                    extensionDict.DowngradeOpen()
                    acTrans.AddNewlyCreatedDBObject(oxrecord, True)
                End Try
                acTrans.Commit()
            Catch ex As System.Exception
                acTrans.Abort()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Context-menu version of match properties. The source may be passed in; otherwise it is
    ''' prompted for, and the method returns if the pick fails. Only entity display settings and
    ''' CopyProperties are copied, without the xrecord, display text and system updates done by
    ''' MatchConnectionProps.
    ''' </summary>
    Public Sub MatchConnectionPropsFromContextMenu(Optional ByVal oSelectedLine As ObjectId = Nothing)
        If CheckLicense() = False Then Return
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ConProp As New ConnectionProperties(acDocument)
        Dim FrLineID As ObjectId
        ' The parameter defaults to the null ObjectId, so comparing with Nothing tells whether a
        ' source was supplied.
        If oSelectedLine <> Nothing Then
            FrLineID = oSelectedLine
        ElseIf SelectAConnection(acDocument, FrLineID, oResManager.GetString("SelectSourceConnection")) Then

        Else
            Return
        End If
        Dim boolFirstSuccess As Boolean = False
        Dim ToLineID As ObjectId
        Do Until boolFirstSuccess
            If SelectAConnection(acDocument, ToLineID, oResManager.GetString("SelectDestinationConnection")) Then
                Using acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, "Match Connection", "Match Connection", False)
                    Using acTrans As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                        Try
                            Dim acFrPLine As Polyline = DirectCast(acTrans.GetObject(FrLineID, OpenMode.ForRead), Polyline)
                            Dim acToPLine As Polyline = DirectCast(acTrans.GetObject(ToLineID, OpenMode.ForWrite), Polyline)
                            acToPLine.ColorIndex = acFrPLine.ColorIndex
                            acToPLine.Layer = acFrPLine.Layer
                            acToPLine.Linetype = acFrPLine.Linetype
                            acToPLine.LinetypeScale = acFrPLine.LinetypeScale
                            acToPLine.LineWeight = acFrPLine.LineWeight
                            ConProp.CopyProperties(acTrans, acFrPLine, acToPLine)
                            acToPLine.DowngradeOpen()
                            acToPLine.Dispose()
                            acToPLine.Dispose()
                            acTrans.Commit()
                        Catch ex As System.Exception
                            acTrans.Abort()
                        End Try
                    End Using
                End Using
            Else
                boolFirstSuccess = True
            End If
        Loop

    End Sub
    ''' <summary>
    ''' Merges selected connections pairwise. It reads each selected polyline's data and type. Then
    ''' every selected connection with a free end tries each other remaining selected connection of
    ''' the same type, case-insensitively, through JoinLine. On success one polyline survives, gains
    ''' model values, and has its geometry tidied; the other is erased and unregistered, and its id
    ''' is added to objIdColRemoved so no loop uses it again. All edits share one transaction, so
    ''' any uncaught exception undoes the whole merge.
    ''' </summary>
    Private Sub MergeConnections(ByVal acDocument As Document,
                                 ByVal SelectedConnColl As ObjectIdCollection,
                                 Optional ByVal IsFromInsertConnection As Boolean = False,
                                 Optional ByVal MrgeNoTolerance As Boolean = False)

        Dim ConProp As New ConnectionProperties(acDocument)
        ' Connection records for the whole document. JoinLine looks up both polylines in this
        ' dictionary, so every selected id needs a record here.
        Dim docConnectionsCol As Dictionary(Of ObjectId, Connection) = ConnectionsManager.GetAllConnections(acDocument).GetConnectionsCollection()

        Using acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, "Merge Connection", "Merge Connection", False)
            Using acTransaction As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                Try
                    ' ConTypeCol holds each id's type string and HydrwConctCol the data read from
                    ' its polyline; both are keyed by ObjectId.
                    Dim ConTypeCol As New Dictionary(Of ObjectId, String)
                    Dim HydrwConctCol As New Dictionary(Of ObjectId, HyDrawSystem.Connection)
                    For Each objtID As ObjectId In SelectedConnColl
                        Dim ConPline As Polyline = acTransaction.GetObject(objtID, OpenMode.ForRead)
                        Dim HydrwConct1 As HyDrawSystem.Connection = New HyDrawSystem.Connection
                        ConProp.ReadData(ConPline, HydrwConct1)
                        'issue fix- if starting connection & ending connection has symbol colour in connection is fixed in ITp and Hydraulics it will give the same value and symbol is not highlighted
                        Try
                            HydrwConctCol.Add(objtID, HydrwConct1)
                            ' The Connection internal property gives the type when it has a value;
                            ' otherwise ConnectionType is used.
                            If Not ConProp.GetPropValue(acTransaction, ConPline, "Connection", "InternalProperties") = String.Empty Then
                                ConTypeCol.Add(objtID, HydrwConct1.InternalProperties.Item("Connection").Value)
                            Else
                                ConTypeCol.Add(objtID, HydrwConct1.InternalProperties.Item("ConnectionType").Value)
                            End If
                            HydrwConct1 = Nothing
                            ' Called after inserting a connection, a selected polyline that has no
                            ' record gets one built from its end points, so the lookups in
                            ' JoinLine find it.
                            If IsFromInsertConnection And Not docConnectionsCol.ContainsKey(objtID) Then
                                Dim acCon As Connection = New Connection(acDocument, ConPline.StartPoint, ConPline.EndPoint)
                                acCon.ObjectId = ConPline.ObjectId
                                docConnectionsCol.Add(ConPline.ObjectId, acCon)
                            End If
                        Catch ex As System.Exception

                        End Try

                    Next
                    Dim docConnectionsColFiltered As Dictionary(Of ObjectId, Connection) = GetConnectionsFromObjIDCol(docConnectionsCol, SelectedConnColl)
                    Dim objIdColRemoved As New ObjectIdCollection
                    Dim BlnMergingDone As Boolean = False
                    For Each kvp As KeyValuePair(Of ObjectId, Connection) In docConnectionsColFiltered
                        If objIdColRemoved.Contains(kvp.Key) = False Then
                            Dim bstStChk As Boolean = False
                            Dim bstEndChk As Boolean = False
                            Dim conV As Connection = kvp.Value
                            If Not conV Is Nothing Then
                                ' An end counts as occupied when it touches a connection or a
                                ' symbol. A source is tried only when at least one of its ends is
                                ' free.
                                If conV.isStartContsToConnection = True Or conV.isStartContsToSymbol = True Then
                                    bstStChk = True
                                End If
                                If conV.isEndContsToConnection = True Or conV.isEndContsToSymbol = True Then
                                    bstEndChk = True
                                End If
                            End If

                            If bstStChk = False Or bstEndChk = False Then
                                'Get start and end point connections will pick only one connection at each end
                                Dim sourceobjid As ObjectId = kvp.Key
                                Dim sourcePline As Polyline = acTransaction.GetObject(sourceobjid, OpenMode.ForRead)
                                ''start-code that fetches the connection which is closest to the start point or end point
                                Dim docConnectionsColAtStartEndPoints As Dictionary(Of ObjectId, Connection) = GetConnectionsAtEndPoints(docConnectionsColFiltered, kvp.Value)
                                For Each kvpX As KeyValuePair(Of ObjectId, Connection) In docConnectionsColFiltered
                                    'flag is introduced to set the connection preference merge accordingly
                                    Dim blnIgnore_StConnected As Boolean = False
                                    Dim blnIgnore_EndConnected As Boolean = False
                                    If kvpX.Key <> kvp.Key And objIdColRemoved.Contains(kvpX.Key) = False Then
                                        ' Candidate end states are read from ConnectionsManager
                                        ' rather than from the filtered dictionary; the same
                                        ' free-end rule then applies to the candidate.
                                        Dim docConnectionX As Connection = ConnectionsManager.GetConnection(acDocument, kvpX.Key)
                                        If docConnectionX.isStartContsToConnection = True Or docConnectionX.isStartContsToSymbol = True Then
                                            blnIgnore_StConnected = True
                                        End If
                                        If docConnectionX.isEndContsToConnection = True Or docConnectionX.isEndContsToSymbol = True Then
                                            blnIgnore_EndConnected = True
                                        End If
                                        If blnIgnore_StConnected = False Or blnIgnore_EndConnected = False Then
                                            Dim targetObjID As ObjectId = kvpX.Key
                                            Dim targetPline As Polyline = acTransaction.GetObject(targetObjID, OpenMode.ForRead)
                                            ' Both ids must have a stored type, and the types must
                                            ' match ignoring case.
                                            If ConTypeCol.ContainsKey(sourceobjid) And ConTypeCol.ContainsKey(targetObjID) Then
                                                If ConTypeCol(sourceobjid).ToUpperInvariant = ConTypeCol(targetObjID).ToUpperInvariant Then
                                                    ' Both polylines are opened for write before
                                                    ' JoinLine, which may move PLine2's end vertex and
                                                    ' join it into PLine1.
                                                    sourcePline.UpgradeOpen()
                                                    targetPline.UpgradeOpen()
                                                    'if connclr is not the same in both objects(targetobject has no symbols at connections) should not merge
                                                    'if connclr in both is same it will go in else section and merge the connections
                                                    If (HydrwConctCol(targetObjID).ModelData.Count > 0 Or (HydrwConctCol(targetObjID).ModelData.Count > 0 AndAlso HydrwConctCol(sourceobjid).ModelData.Count > 0)) Then
                                                        'To preserve both model and design data properties when two connections are merged-
                                                        Dim tempPline As Polyline = sourcePline
                                                        sourcePline = targetPline
                                                        targetPline = tempPline
                                                        tempPline = Nothing
                                                        Dim kvpTemp As KeyValuePair(Of ObjectId, Connection) = kvp
                                                        kvp = kvpX
                                                        kvpX = kvpTemp
                                                        kvpTemp = Nothing
                                                    End If

                                                    Dim MrgeNoTolerance_Updated As Boolean = MrgeNoTolerance
                                                    ' When either touching end already meets a symbol or
                                                    ' a third connection, JoinLine is told a dot is
                                                    ' present and makes no join.
                                                    Dim Con_TypeDotPresent As Boolean = IsConnectionDotPresent(kvp.Value, kvpX.Value)

                                                    If JoinLine(sourcePline, targetPline, docConnectionsCol, Con_TypeDotPresent, MrgeNoTolerance_Updated) Then
                                                        Copyproperties(sourcePline, HydrwConctCol(sourceobjid), HydrwConctCol(targetObjID), acDocument)
                                                        polylineobjectid = sourcePline.ObjectId 'issue fix-system will insert the symbol on the full line rather than changing as per the current connection is getting updated
                                                        ' After the target is erased, its record is removed
                                                        ' from the connections manager by id.
                                                        targetPline.Erase()
                                                        ConnectionsManager.RemoveConnection(acDocument, targetPline.ObjectId)
                                                        BlnMergingDone = True
                                                        ' Right-angling and colinear removal run on the
                                                        ' survivor after every successful join, before it is
                                                        ' tried against the next candidate.
                                                        ChangeConnectionToRightAngle(sourcePline)
                                                        RemoveColinearLines(sourcePline)
                                                        objIdColRemoved.Add(kvpX.Key)
                                                    End If

                                                    sourcePline.DowngradeOpen()
                                                End If
                                                ' Only a target that survived is disposed here; an
                                                ' erased one is left to the transaction.
                                                If targetPline.IsErased = False Then
                                                    targetPline.Dispose()
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                sourcePline.Dispose()
                                ''end-code that fetches the connection which is closest to the start point or end point
                            End If
                        End If
                    Next
                    ' Only interactive merges report that nothing could be merged; insert-driven
                    ' merges stay silent.
                    If IsFromInsertConnection = False Then
                        If BlnMergingDone = False Then
                            MsgBox(oResManager.GetString("SelectedConnectionLinesCannotBeMerged"), MsgBoxStyle.OkOnly, oResManager.GetString("ObdeVex"))
                        End If
                    End If

                    acTransaction.Commit()
                Catch ex As System.Exception
                    acTransaction.Abort()
                End Try
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Reports whether the ends where two connections meet are already occupied. Each end is
    ''' flagged when it touches a symbol or a connection other than the partner. The first
    ''' coinciding end pair within oJoinTolerance, tested start-start, start-end, end-end,
    ''' end-start, picks the two flags that count, and the result is True if either is set. Example:
    ''' con1 ends at (5,0), con2 starts at (5,0), and con2's start also meets a third line, so the
    ''' result is True. With no coinciding ends the result is False.
    ''' </summary>
    Private Function IsConnectionDotPresent(con1 As Connection, con2 As Connection)
        Dim Tol1 As Tolerance = New Tolerance(oJoinTolerance, oJoinTolerance)
        Dim blnConnection1 As Boolean = False
        Dim blnConnection2 As Boolean = False
        Dim blnCon1StartSymbolValue As Boolean = False
        Dim blnCon1EndSymbolValue As Boolean = False
        Dim blnCon2StartSymbolValue As Boolean = False
        Dim blnCon2EndSymbolValue As Boolean = False
        If con2.isStartContsToConnection = True Then
            If con2.StartConnectedToConnectionID <> con1.ObjectId Then
                blnCon2StartSymbolValue = True
            End If
        End If
        If con2.isStartContsToSymbol = True Then blnCon2StartSymbolValue = True
        If con2.isEndContsToConnection = True Then
            If con2.EndConnectedToConnectionID <> con1.ObjectId Then
                blnCon2EndSymbolValue = True
            End If

        End If
        If con2.isEndContsToSymbol = True Then blnCon2EndSymbolValue = True
        If con1.isStartContsToConnection = True Then
            If con1.StartConnectedToConnectionID <> con2.ObjectId Then
                blnCon1StartSymbolValue = True
            End If

        End If
        If con1.isStartContsToSymbol = True Then blnCon1StartSymbolValue = True
        If con1.isEndContsToConnection = True Then
            If con1.EndConnectedToConnectionID <> con2.ObjectId Then
                blnCon1EndSymbolValue = True
            End If

        End If
        If con1.isEndContsToSymbol = True Then blnCon1EndSymbolValue = True
        If con1.StartPoint.IsEqualTo(con2.StartPoint, Tol1) Then
            blnConnection1 = blnCon1StartSymbolValue
            blnConnection2 = blnCon2StartSymbolValue
        ElseIf con1.StartPoint.IsEqualTo(con2.EndPoint, Tol1) Then
            blnConnection1 = blnCon1StartSymbolValue
            blnConnection2 = blnCon2EndSymbolValue
        ElseIf con1.EndPoint.IsEqualTo(con2.EndPoint, Tol1) Then
            blnConnection1 = blnCon1EndSymbolValue
            blnConnection2 = blnCon2EndSymbolValue
        ElseIf con1.EndPoint.IsEqualTo(con2.StartPoint, Tol1) Then
            blnConnection1 = blnCon1EndSymbolValue
            blnConnection2 = blnCon2StartSymbolValue
        End If

        If blnConnection1 = True Or blnConnection2 = True Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Counts connections that have an end at conPoint, using the default geometric tolerance, and
    ''' stops at the third. A connection with both ends on the point counts once. True therefore
    ''' means at least three connections end there, and JoinLine then refuses the join.
    ''' </summary>
    Private Function MorethanTwoConnectionsAtPoint(ByVal docConnectionsCol As Dictionary(Of ObjectId, Connection), ByVal conPoint As Point3d) As Boolean
        Dim Connectionsatpoint As Integer = 0
        For Each kvp As KeyValuePair(Of ObjectId, Connection) In docConnectionsCol
            If kvp.Value.StartPoint.IsEqualTo(conPoint) Or kvp.Value.EndPoint.IsEqualTo(conPoint) Then
                Connectionsatpoint += 1
                If Connectionsatpoint > 2 Then Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Collects connections other than connect that have an end within twice oJoinTolerance of
    ''' either end of connect; with a tolerance of 0.1 the reach is 0.2. The ElseIf keeps a
    ''' connection from being added twice.
    ''' </summary>
    Private Function GetConnectionsAtEndPoints(ByVal ConnectionsCol As Dictionary(Of ObjectId, Connection), ByVal connect As Connection) As Dictionary(Of ObjectId, Connection)
        Dim ConsAtEndPoints As New Dictionary(Of ObjectId, Connection)
        For Each kvp As KeyValuePair(Of ObjectId, Connection) In ConnectionsCol
            If kvp.Key <> connect.ObjectId Then
                If kvp.Value.EndPoint.DistanceTo(connect.EndPoint) <= oJoinTolerance * 2 Or kvp.Value.EndPoint.DistanceTo(connect.StartPoint) <= oJoinTolerance * 2 Then
                    ConsAtEndPoints.Add(kvp.Key, kvp.Value)
                ElseIf kvp.Value.StartPoint.DistanceTo(connect.EndPoint) <= oJoinTolerance * 2 Or kvp.Value.StartPoint.DistanceTo(connect.StartPoint) <= oJoinTolerance * 2 Then
                    ConsAtEndPoints.Add(kvp.Key, kvp.Value)
                End If
            End If
        Next
        Return ConsAtEndPoints
    End Function
    ''' <summary>
    ''' Keeps, in selection order, the records for selected ids that exist in the document
    ''' collection and are not Nothing. Ids without a record are dropped.
    ''' </summary>
    Private Function GetConnectionsFromObjIDCol(ByVal docConnectionsCol As Dictionary(Of ObjectId, Connection), ByVal SelectedConnColl As ObjectIdCollection) As Dictionary(Of ObjectId, Connection)
        Dim docConnectionsColFiltered As New Dictionary(Of ObjectId, Connection)
        For i = 0 To SelectedConnColl.Count - 1
            If docConnectionsCol.ContainsKey(SelectedConnColl(i)) Then
                Dim acCon As Connection = docConnectionsCol(SelectedConnColl(i))
                If acCon IsNot Nothing = True Then
                    docConnectionsColFiltered.Add(acCon.ObjectId, acCon)
                End If

            End If
        Next
        Return docConnectionsColFiltered
    End Function
    ''' <summary>
    ''' Accepts arcs, lines and polylines, converts them into connections through FilterForJumper,
    ''' and then merges the result with tolerance-based end matching. It does not set
    ''' oJoinTolerance, so the merge uses whatever value the field currently holds.
    ''' </summary>
    <CommandMethod("ConvertToHydrawConnectionsAndJoin")>
    Public Sub JoinAndConvertConnections()
        If CheckLicense() = False Then Return
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim SelectedConnColl As New ObjectIdCollection
        If SelectConnectionsWithArcs(acDocument, SelectedConnColl) Then
            SelectedConnColl = FilterForJumper(SelectedConnColl, acDocument)
            If SelectedConnColl IsNot Nothing AndAlso SelectedConnColl.Count > 0 Then
                MergeConnections(acDocument, SelectedConnColl, False, False)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Erases every selected arc and records its start and end, then turns each remaining polyline
    ''' and line into a connection. A polyline end within 0.01 of an arc's start moves to that arc's
    ''' end: with an arc from (0,0) to (5,5), a polyline ending at (0,0.005) ends at (5,5). Lines
    ''' become new polylines in model space and are erased. Only converted ids are returned. Two
    ''' arcs sharing a start point make Add throw, which aborts everything and returns Nothing.
    ''' </summary>
    Private Function FilterForJumper(ByVal idArry As ObjectIdCollection, ByVal acDoc As Document) As ObjectIdCollection

        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Dim ConnectionsColl As New Dictionary(Of Point3d, Point3d)
        Dim countArcsNotConnection As Integer = 0
        Dim selArcIdArry As New ObjectIdCollection
        Dim idArrayDelete As New List(Of ObjectId)
        Using acTrans
            Try
                For Each ObjId As ObjectId In idArry
                    Dim ent As Entity = acTrans.GetObject(ObjId, OpenMode.ForRead)
                    If TypeOf (ent) Is Arc Then
                        Dim Arc1 As Arc = DirectCast(ent, Arc)
                        Dim ConStPoint As Point3d = Arc1.StartPoint
                        Dim ConEndPoint As Point3d = Arc1.EndPoint
                        ConnectionsColl.Add(ConStPoint, ConEndPoint)
                        ent.UpgradeOpen()
                        ent.Erase()
                        idArrayDelete.Add(ObjId)
                    End If
                    ent.Dispose()
                Next
                If Not idArrayDelete Is Nothing Then
                    For Each ObjarcId As ObjectId In idArrayDelete
                        ' Arc ids are removed from the passed collection itself, so the caller's
                        ' collection changes as well.
                        idArry.Remove(ObjarcId)
                    Next
                End If
                For Each Objid As ObjectId In idArry
                    If Not IsNothing(Objid) Then
                        Dim ent As Entity = acTrans.GetObject(Objid, OpenMode.ForRead)
                        If TypeOf (ent) Is Polyline Then
                            Dim Pline As Polyline = DirectCast(ent, Polyline)
                            Pline.UpgradeOpen()
                            'added this code to recreate elbowed connection for mas connection
                            For Each key As Point3d In ConnectionsColl.Keys
                                If Pline.StartPoint.DistanceTo(key) <= 0.01 Then
                                    Pline.SetPointAt(0, New Point2d(ConnectionsColl(key).X, ConnectionsColl(key).Y))
                                End If
                                If Pline.EndPoint.DistanceTo(key) <= 0.01 Then
                                    Pline.SetPointAt(Pline.NumberOfVertices - 1, New Point2d(ConnectionsColl(key).X, ConnectionsColl(key).Y))
                                End If
                            Next

                            Dim con As New CreateConnection()
                            ' ChangePolylineToConnector receives Pressure and Hydraulics for every
                            ' converted polyline, whatever the source entity was.
                            con.ChangePolylineToConnector(acDoc, acTrans, Pline, "Pressure", "Hydraulics")
                            con = Nothing
                            Pline.DowngradeOpen()
                            selArcIdArry.Add(Objid)
                        ElseIf TypeOf (ent) Is Line Then
                            Dim ObjIdPoly As Autodesk.AutoCAD.DatabaseServices.ObjectId
                            Dim bt As BlockTable = acTrans.GetObject(acDoc.Database.BlockTableId, OpenMode.ForRead)
                            Dim modelSpace As BlockTableRecord = acTrans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                            Dim ln As Line = DirectCast(ent, Line)
                            ' The new polyline copies the line's end points in 2D; the Z
                            ' coordinates of the line are not carried over.
                            Dim Pline As New Polyline
                            Pline.SetDatabaseDefaults()
                            Pline.AddVertexAt(0, New Point2d(ln.StartPoint.X, ln.StartPoint.Y), 0, 0, 0)
                            Pline.AddVertexAt(1, New Point2d(ln.EndPoint.X, ln.EndPoint.Y), 0, 0, 0)
                            'added this code to recreate elbowed connection for mas connection
                            For Each key As Point3d In ConnectionsColl.Keys
                                If Pline.StartPoint.DistanceTo(key) <= 0.01 Then
                                    Pline.SetPointAt(0, New Point2d(ConnectionsColl(key).X, ConnectionsColl(key).Y))
                                End If
                                If Pline.EndPoint.DistanceTo(key) <= 0.01 Then
                                    Pline.SetPointAt(Pline.NumberOfVertices - 1, New Point2d(ConnectionsColl(key).X, ConnectionsColl(key).Y))
                                End If
                            Next
                            ' The replacement is appended and registered with the transaction
                            ' before ChangePolylineToConnector runs, and only then is the original
                            ' line erased.
                            ObjIdPoly = modelSpace.AppendEntity(Pline)
                            acTrans.AddNewlyCreatedDBObject(Pline, True)
                            Dim con As New CreateConnection()
                            con.ChangePolylineToConnector(acDoc, acTrans, Pline, "Pressure", "Hydraulics")
                            selArcIdArry.Add(ObjIdPoly)
                            ent.UpgradeOpen()
                            ent.Erase()
                            con = Nothing
                        End If
                        ent.Dispose()
                    End If

                Next
                acTrans.Commit()
                Return selArcIdArry
            Catch ex As System.Exception
                acTrans.Abort()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Entry point for code that already holds the ids. It sets the join tolerance from the drawing
    ''' units, 0.1 for feet drawings and 2.54 otherwise, and merges with tolerance-based end
    ''' matching when the collection is not empty.
    ''' </summary>
    Public Sub JoinConnections(ByVal SelectedConnColl As ObjectIdCollection, Optional ByVal IsFromInsertConnection As Boolean = False)
        If CheckLicense() = False Then Return
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        If ObjSettingsutility.DrawingUnit = HyDrawCAD2024_Utility.Settings.EnumUnitType.Feet Then
            oJoinTolerance = 0.1
        Else
            oJoinTolerance = 2.54
        End If
        If SelectedConnColl.Count > 0 Then
            MergeConnections(acDocument, SelectedConnColl, IsFromInsertConnection, False)
        End If
    End Sub
    ''' <summary>
    ''' Merges connections from the pick set or a prompt after the user confirms the message box.
    ''' MrgeNoTolerance is True here, so JoinLine pairs connections by their closest ends instead of
    ''' a distance limit. oJoinTolerance is still set because IsConnectionDotPresent uses it to find
    ''' the touching ends.
    ''' </summary>
    <CommandMethod("MergeConnections", CommandFlags.UsePickSet)>
    Public Sub JoinConnections()
        If CheckLicense() = False Then Return
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        If ObjSettingsutility.DrawingUnit = HyDrawCAD2024_Utility.Settings.EnumUnitType.Feet Then
            oJoinTolerance = 0.1
        Else
            oJoinTolerance = 2.54
        End If
        Dim SelectedConnColl As New ObjectIdCollection
        Dim boolPresetSelection As Boolean = False
        boolPresetSelection = getActiveSelectedConnections(acDocument, SelectedConnColl)
        If boolPresetSelection = False Then
            boolPresetSelection = SelectConnections(acDocument, SelectedConnColl)
        End If
        If boolPresetSelection Then
            If SelectedConnColl.Count > 0 Then

                ' Cancel in the confirmation dialog leaves the drawing unchanged.
                If MsgBox(oResManager.GetString("ConnectionDataWillBeMergedCheckForProperLineSizing"), MsgBoxStyle.OkCancel, oResManager.GetString("ObdeVex")) = MsgBoxResult.Ok Then
                    MergeConnections(acDocument, SelectedConnColl, False, True)
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' Merges the connections found around one polyline, taking the units from drgSetting rather
    ''' than the stored settings. A merge runs only when at least two connections are found. It runs
    ''' in insert mode, which adds missing records and shows no failure message.
    ''' </summary>
    Public Sub CheckJoinConnectionForALine(ByVal oConnection As Polyline, ByVal drgSetting As HyDrawCAD2024_Utility.Settings)
        acDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim ConProp As New ConnectionProperties(acDocument)
        Dim SelectedConnColl As New ObjectIdCollection
        If drgSetting.DrawingUnit = HyDrawCAD2024_Utility.Settings.EnumUnitType.Feet Then
            oJoinTolerance = 0.1
        Else
            oJoinTolerance = 2.54
        End If
        If SelectConnectionsForALine(acDocument, oConnection, SelectedConnColl, drgSetting) Then
            If SelectedConnColl.Count > 1 Then
                MergeConnections(acDocument, SelectedConnColl, True, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills empty model values of HydrwConct1 with the non-empty values of HydrwConct2 and writes
    ''' each filled value onto PLine1. Existence is checked by internal name, but values are read
    ''' and written at the same position j in both lists, so shared properties must appear in the
    ''' same order in both.
    ''' </summary>
    Private Sub Copyproperties(ByRef PLine1 As Polyline, ByRef HydrwConct1 As HyDrawSystem.Connection, ByVal HydrwConct2 As HyDrawSystem.Connection, ByVal acDocument As Document)
        If HydrwConct2.ModelData.Count > 0 Then
            If objsymbolprop Is Nothing Then objsymbolprop = New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
            For j = 0 To HydrwConct2.ModelData.Count - 1
                If HydrwConct1.ModelData.PropertyExists(HydrwConct2.ModelData.Item(j).InternalName) Then
                    If HydrwConct2.ModelData.Item(j).Value <> "" And HydrwConct1.ModelData.Item(j).Value = "" Then
                        HydrwConct1.ModelData.Item(j).Value = HydrwConct2.ModelData.Item(j).Value
                        objsymbolprop.UpadateModelPropertyValue(PLine1, HydrwConct1.ModelData.Item(j))
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Joins PLine2 into PLine1 at one pair of touching ends and returns True, otherwise False. The
    ''' touching segments must be non-parallel within 0.01 or pass IsMyLinear, and at most two
    ''' connections may end at the joint. PLine2's end is first moved exactly onto PLine1's end, so
    ''' JoinEntity gets coincident points. When ConDotPresent is True both dot flags are set and no
    ''' branch joins, so the result is always False.
    ''' </summary>
    Public Function JoinLine(ByRef PLine1 As Polyline, ByRef PLine2 As Polyline, ByVal docConnectionsCol As Dictionary(Of ObjectId, Connection), ByVal ConDotPresent As Boolean, Optional ByVal MrgeNoTolerance As Boolean = False) As Boolean
        Dim line1 As LineSegment3d
        Dim line2 As LineSegment3d
        Dim Tol1 As Tolerance = New Tolerance(0.01, 0.01)

        Dim blnCon1Dot As Boolean = False
        Dim blnCon2Dot As Boolean = False
        If ConDotPresent = True Then
            blnCon1Dot = True
            blnCon2Dot = True
        End If
        ' Closest-ends mode. The pair with the smallest rounded distance wins regardless of its
        ' size, and both touching ends must be free in docConnectionsCol and share an exact X or
        ' Y. Example: PLine1 (0,0)-(10,0) and PLine2 (10,5)-(10,20) give 11.18, 22.36, 5 and 20,
        ' so pair 2 wins. X is 10 on both, and the segments are not parallel. PLine2's start moves
        ' to (10,0), and the result is (0,0)-(10,0)-(10,20).
        If MrgeNoTolerance = True Then
            Dim startstartDistBWPoints As Double = Math.Round(PLine1.StartPoint.DistanceTo(PLine2.StartPoint), 2)
            Dim startendDistBWPoints As Double = Math.Round(PLine1.StartPoint.DistanceTo(PLine2.EndPoint), 2)
            Dim endstartDistBWPoints As Double = Math.Round(PLine1.EndPoint.DistanceTo(PLine2.StartPoint), 2)
            Dim endendDistBWPoints As Double = Math.Round(PLine1.EndPoint.DistanceTo(PLine2.EndPoint), 2)

            Dim distanceArry(3) As Double
            distanceArry(0) = startstartDistBWPoints
            distanceArry(1) = startendDistBWPoints
            distanceArry(2) = endstartDistBWPoints
            distanceArry(3) = endendDistBWPoints
            Dim minimumvalue As Double = distanceArry(0)
            ' firstIndex starts at 0, and the comparison is strict, so ties keep the earlier pair.
            ' When the start-start distance is the smallest, or all distances are equal, pair 0 is
            ' used.
            Dim firstIndex As Integer
            For i = 0 To distanceArry.Length - 1
                If distanceArry(i) < minimumvalue Then
                    minimumvalue = distanceArry(i)
                    firstIndex = i
                End If
            Next
            If firstIndex = 0 Then 'if the 1st endpt of 1st line is closer to 1st endpt of the 2nd line
                ' Both polylines must have a record in docConnectionsCol; a missing key makes the
                ' indexer throw, and the caller then aborts the whole merge.
                If docConnectionsCol(PLine1.ObjectId).isStartContsToSymbol = False And docConnectionsCol(PLine2.ObjectId).isStartContsToSymbol = False _
                    And docConnectionsCol(PLine1.ObjectId).isStartContsToConnection = False And docConnectionsCol(PLine2.ObjectId).isStartContsToConnection = False Then
                    ' The coordinates must be exactly equal. Ends that are merely close on both
                    ' axes do not qualify.
                    If PLine1.StartPoint.X = PLine2.StartPoint.X Or PLine1.StartPoint.Y = PLine2.StartPoint.Y Then
                        If MorethanTwoConnectionsAtPoint(docConnectionsCol, PLine1.StartPoint) = True Then Return False

                        ' The segments next to the joint are compared: the first segment for a
                        ' start and the last segment for an end.
                        line1 = PLine1.GetLineSegmentAt(0)
                        line2 = PLine2.GetLineSegmentAt(0)
                        If blnCon1Dot = False Then
                            If line1.IsParallelTo(line2, Tol1) = False Then

                                PLine2.SetPointAt(0, New Point2d(PLine1.StartPoint.X, PLine1.StartPoint.Y))
                                PLine1.JoinEntity(PLine2)
                                Return True
                            ElseIf IsMyLinear(line1, line2) = True Then
                                PLine2.SetPointAt(0, New Point2d(PLine1.StartPoint.X, PLine1.StartPoint.Y))
                                PLine1.JoinEntity(PLine2)
                                Return True
                            End If
                        End If
                    End If
                End If
            ElseIf firstIndex = 1 Then 'if the 1st endpt of 1st line is closer to 2nd endpt of the 2nd line
                If docConnectionsCol(PLine1.ObjectId).isStartContsToSymbol = False And docConnectionsCol(PLine2.ObjectId).isEndContsToSymbol = False _
                    And docConnectionsCol(PLine1.ObjectId).isStartContsToConnection = False And docConnectionsCol(PLine2.ObjectId).isEndContsToConnection = False Then
                    If PLine1.StartPoint.X = PLine2.EndPoint.X Or PLine1.StartPoint.Y = PLine2.EndPoint.Y Then
                        If MorethanTwoConnectionsAtPoint(docConnectionsCol, PLine1.StartPoint) = True Then Return False

                        line1 = PLine1.GetLineSegmentAt(0)
                        line2 = PLine2.GetLineSegmentAt(PLine2.NumberOfVertices - 2)
                        If blnCon2Dot = False Then
                            If line1.IsParallelTo(line2, Tol1) = False Then
                                PLine2.SetPointAt(PLine2.NumberOfVertices - 1, New Point2d(PLine1.StartPoint.X, PLine1.StartPoint.Y))
                                PLine1.JoinEntity(PLine2)
                                Return True
                            ElseIf IsMyLinear(line1, line2) = True Then
                                PLine2.SetPointAt(PLine2.NumberOfVertices - 1, New Point2d(PLine1.StartPoint.X, PLine1.StartPoint.Y))
                                PLine1.JoinEntity(PLine2)
                                Return True
                            End If
                        End If
                    End If
                End If
            ElseIf firstIndex = 2 Then 'if the 2nd endpt of 1st line is closer to 1st endpt of the 2nd line
                If docConnectionsCol(PLine1.ObjectId).isEndContsToSymbol = False And docConnectionsCol(PLine2.ObjectId).isStartContsToSymbol = False _
                    And docConnectionsCol(PLine1.ObjectId).isEndContsToConnection = False And docConnectionsCol(PLine2.ObjectId).isStartContsToConnection = False Then
                    If PLine1.EndPoint.X = PLine2.StartPoint.X Or PLine1.EndPoint.Y = PLine2.StartPoint.Y Then
                        If MorethanTwoConnectionsAtPoint(docConnectionsCol, PLine1.EndPoint) = True Then Return False

                        line1 = PLine1.GetLineSegmentAt(PLine1.NumberOfVertices - 2)
                        line2 = PLine2.GetLineSegmentAt(0)
                        If blnCon1Dot = False Then
                            If line1.IsParallelTo(line2, Tol1) = False Then
                                PLine2.SetPointAt(0, New Point2d(PLine1.EndPoint.X, PLine1.EndPoint.Y))
                                PLine1.JoinEntity(PLine2)
                                Return True
                            ElseIf IsMyLinear(line1, line2) = True Then
                                PLine2.SetPointAt(0, New Point2d(PLine1.EndPoint.X, PLine1.EndPoint.Y))
                                PLine1.JoinEntity(PLine2)
                                Return True
                            End If
                        End If
                    End If
                End If
            ElseIf firstIndex = 3 Then 'if the 2nd endpt of 1st line is closer to 2nd endpt of the 2nd line
                If docConnectionsCol(PLine1.ObjectId).isEndContsToSymbol = False And docConnectionsCol(PLine2.ObjectId).isEndContsToSymbol = False _
                    And docConnectionsCol(PLine1.ObjectId).isEndContsToConnection = False And docConnectionsCol(PLine2.ObjectId).isEndContsToConnection = False Then
                    If PLine1.EndPoint.X = PLine2.EndPoint.X Or PLine1.EndPoint.Y = PLine2.EndPoint.Y Then
                        If MorethanTwoConnectionsAtPoint(docConnectionsCol, PLine1.EndPoint) = True Then Return False

                        line1 = PLine1.GetLineSegmentAt(PLine1.NumberOfVertices - 2)
                        line2 = PLine2.GetLineSegmentAt(PLine2.NumberOfVertices - 2)
                        If blnCon2Dot = False Then
                            If line1.IsParallelTo(line2, Tol1) = False Then
                                PLine2.SetPointAt(PLine2.NumberOfVertices - 1, New Point2d(PLine1.EndPoint.X, PLine1.EndPoint.Y))
                                PLine1.JoinEntity(PLine2)
                                Return True
                            ElseIf IsMyLinear(line1, line2) = True Then
                                PLine2.SetPointAt(PLine2.NumberOfVertices - 1, New Point2d(PLine1.EndPoint.X, PLine1.EndPoint.Y))
                                PLine1.JoinEntity(PLine2)
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' Tolerance mode. The four end pairs are tested in a fixed order, and the first within
            ' oJoinTolerance is used even when a later pair is closer. No free-end check is made
            ' here. With oJoinTolerance 2.54, ends 2 apart qualify, and PLine2's end moves 2 units
            ' onto PLine1's end.
            Dim startstartDistBWPoints As Double = Math.Round(PLine1.StartPoint.DistanceTo(PLine2.StartPoint), 2)
            Dim startendDistBWPoints As Double = Math.Round(PLine1.StartPoint.DistanceTo(PLine2.EndPoint), 2)
            Dim endstartDistBWPoints As Double = Math.Round(PLine1.EndPoint.DistanceTo(PLine2.StartPoint), 2)
            Dim endendDistBWPoints As Double = Math.Round(PLine1.EndPoint.DistanceTo(PLine2.EndPoint), 2)

            If startstartDistBWPoints <= oJoinTolerance Then 'if the 1st endpt of 1st line is closer to 1st endpt of the 2nd line
                If MorethanTwoConnectionsAtPoint(docConnectionsCol, PLine1.StartPoint) = True Then Return False

                line1 = PLine1.GetLineSegmentAt(0)
                line2 = PLine2.GetLineSegmentAt(0)
                If blnCon1Dot = False Then
                    If line1.IsParallelTo(line2, Tol1) = False Then

                        PLine2.SetPointAt(0, New Point2d(PLine1.StartPoint.X, PLine1.StartPoint.Y))
                        PLine1.JoinEntity(PLine2)
                        Return True
                    ElseIf IsMyLinear(line1, line2) = True Then
                        PLine2.SetPointAt(0, New Point2d(PLine1.StartPoint.X, PLine1.StartPoint.Y))
                        PLine1.JoinEntity(PLine2)
                        Return True
                    End If
                End If
            ElseIf startendDistBWPoints <= oJoinTolerance Then 'if the 1st endpt of 1st line is closer to 2nd endpt of the 2nd line
                If MorethanTwoConnectionsAtPoint(docConnectionsCol, PLine1.StartPoint) = True Then Return False

                line1 = PLine1.GetLineSegmentAt(0)
                line2 = PLine2.GetLineSegmentAt(PLine2.NumberOfVertices - 2)
                If blnCon2Dot = False Then
                    If line1.IsParallelTo(line2, Tol1) = False Then
                        PLine2.SetPointAt(PLine2.NumberOfVertices - 1, New Point2d(PLine1.StartPoint.X, PLine1.StartPoint.Y))
                        PLine1.JoinEntity(PLine2)
                        Return True
                    ElseIf IsMyLinear(line1, line2) = True Then
                        PLine2.SetPointAt(PLine2.NumberOfVertices - 1, New Point2d(PLine1.StartPoint.X, PLine1.StartPoint.Y))
                        PLine1.JoinEntity(PLine2)
                        Return True
                    End If
                End If
            ElseIf endstartDistBWPoints <= oJoinTolerance Then 'if the 2nd endpt of 1st line is closer to 1st endpt of the 2nd line
                If MorethanTwoConnectionsAtPoint(docConnectionsCol, PLine1.EndPoint) = True Then Return False

                line1 = PLine1.GetLineSegmentAt(PLine1.NumberOfVertices - 2)
                line2 = PLine2.GetLineSegmentAt(0)
                If blnCon1Dot = False Then
                    If line1.IsParallelTo(line2, Tol1) = False Then
                        PLine2.SetPointAt(0, New Point2d(PLine1.EndPoint.X, PLine1.EndPoint.Y))
                        PLine1.JoinEntity(PLine2)
                        Return True
                    ElseIf IsMyLinear(line1, line2) = True Then
                        PLine2.SetPointAt(0, New Point2d(PLine1.EndPoint.X, PLine1.EndPoint.Y))
                        PLine1.JoinEntity(PLine2)
                        Return True
                    End If
                End If
            ElseIf endendDistBWPoints <= oJoinTolerance Then 'if the 2nd endpt of 1st line is closer to 2nd endpt of the 2nd line
                If MorethanTwoConnectionsAtPoint(docConnectionsCol, PLine1.EndPoint) = True Then Return False

                line1 = PLine1.GetLineSegmentAt(PLine1.NumberOfVertices - 2)
                line2 = PLine2.GetLineSegmentAt(PLine2.NumberOfVertices - 2)
                If blnCon2Dot = False Then
                    If line1.IsParallelTo(line2, Tol1) = False Then
                        PLine2.SetPointAt(PLine2.NumberOfVertices - 1, New Point2d(PLine1.EndPoint.X, PLine1.EndPoint.Y))
                        PLine1.JoinEntity(PLine2)
                        Return True
                    ElseIf IsMyLinear(line1, line2) = True Then
                        PLine2.SetPointAt(PLine2.NumberOfVertices - 1, New Point2d(PLine1.EndPoint.X, PLine1.EndPoint.Y))
                        PLine1.JoinEntity(PLine2)
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Decides whether two segments already found parallel may still be joined, using a 0.01
    ''' threshold. Both vertical with ls1's end X near ls2's start X gives True. Both non-vertical
    ''' with ls1's end Y near ls2's start Y gives True. Both horizontal at different Y gives False.
    ''' Otherwise absolute slopes are compared, and a vertical segment leaves ls1Slope at -1 and
    ''' ls2Slope at 0, giving False. Example: vertical x = 5 and x = 8 fall through to -1 against 0
    ''' and return False.
    ''' </summary>
    Private Function IsMyLinear(ByVal ls1 As LineSegment3d, ByVal ls2 As LineSegment3d) As Boolean

        Dim ls1stp_x As Double = ls1.StartPoint.X
        Dim ls1endp_x As Double = ls1.EndPoint.X
        Dim ls1stp_y As Double = ls1.StartPoint.Y
        Dim ls1endp_y As Double = ls1.EndPoint.Y

        Dim ls2stp_x As Double = ls2.StartPoint.X
        Dim ls2endp_x As Double = ls2.EndPoint.X
        Dim ls2stp_y As Double = ls2.StartPoint.Y
        Dim ls2endp_y As Double = ls2.EndPoint.Y

        Dim ls1Slope As Double = -1
        Dim ls2Slope As Double
        If Math.Abs(ls1endp_x - ls1stp_x) < 0.01 And Math.Abs(ls2endp_x - ls2stp_x) < 0.01 And Math.Abs(ls1endp_x - ls2stp_x) < 0.01 Then
            Return True
        ElseIf Not Math.Abs(ls1endp_x - ls1stp_x) < 0.01 And Not Math.Abs(ls2stp_x - ls2endp_x) < 0.01 And Math.Abs(ls1endp_y - ls2stp_y) < 0.01 Then
            Return True
        ElseIf Math.Abs(ls1endp_y - ls1stp_y) < 0.01 And Math.Abs(ls2endp_y - ls2stp_y) < 0.01 And Not Math.Abs(ls1endp_y - ls2stp_y) < 0.01 Then
            Return False
        End If
        If Not Math.Abs(ls1endp_x - ls1stp_x) < 0.01 And Not Math.Abs(ls2stp_x - ls2endp_x) < 0.01 Then
            ls1Slope = (ls1endp_y - ls1stp_y) / (ls1endp_x - ls1stp_x)
            ls2Slope = (ls2endp_y - ls2stp_y) / (ls2endp_x - ls2stp_x)
        End If
        ' The absolute slopes must be exactly equal, so slopes 1 and -1 count as matching.
        If Math.Abs(ls1Slope) = Math.Abs(ls2Slope) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds to HydrwConct1 every model property it lacks, except connectiontype (compared in lower
    ''' case), and every design property it lacks. All accessories of HydrwConct2 are appended.
    ''' Properties HydrwConct1 already has keep their values.
    ''' </summary>
    Private Sub JoinProperties(ByVal acDocument As Document, ByVal PLine1 As Polyline, ByVal PLine2 As Polyline, ByRef HydrwConct1 As HyDrawSystem.Connection, ByVal HydrwConct2 As HyDrawSystem.Connection)
        Dim mProp As HyDrawSystem.PropertySpec

        For Each mProp In HydrwConct2.ModelData
            If mProp.InternalName.ToLowerInvariant <> "connectiontype" Then
                If HydrwConct1.ModelData.PropertyExists(mProp.InternalName) = False Then
                    HydrwConct1.ModelData.AddProperty(mProp)
                End If
            End If
        Next
        For Each mProp In HydrwConct2.DesignData
            If HydrwConct1.DesignData.PropertyExists(mProp.InternalName) = False Then
                HydrwConct1.DesignData.AddProperty(mProp)
            End If
        Next

        If HydrwConct2.Accessories.Count > 0 Then
            Dim oaccessory As HyDrawSystem.Accessory
            For Each oaccessory In HydrwConct2.Accessories
                HydrwConct1.Accessories.Add(oaccessory, False)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Finds the segment under the picked point. The point is converted from the current UCS to
    ''' world coordinates and snapped onto the polyline. The first segment whose closest point
    ''' equals it supplies the start index and both vertices, so a pick on a shared vertex selects
    ''' the earlier segment. With no match or on an exception the function returns 0, and StartPoint
    ''' and EndPoint keep their incoming values.
    ''' </summary>
    Private Function GetStartVertexOfStretchLine(ByVal LineId As ObjectId, ByVal SelPoint As Point3d, ByRef StartPoint As Point2d, ByRef EndPoint As Point2d) As Integer
        Using acTrans As OpenCloseTransaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartOpenCloseTransaction
            Try
                Dim acPLine As Polyline = DirectCast(acTrans.GetObject(LineId, OpenMode.ForRead), Polyline)
                ' SelPoint is ByVal, so this conversion does not reach the caller, which passes
                ' the unconverted pick point to the jig as its base point.
                SelPoint = SelPoint.TransformBy(acDocument.Editor.CurrentUserCoordinateSystem)
                SelPoint = acPLine.GetClosestPointTo(SelPoint, False)
                For i As Integer = 0 To acPLine.NumberOfVertices - 2
                    ' A temporary database-less Line per segment gives the closest-point test, and
                    ' it is disposed on both exit paths.
                    Dim SegmentLine As New Line(acPLine.GetPoint3dAt(i), acPLine.GetPoint3dAt(i + 1))

                    If SegmentLine.GetClosestPointTo(SelPoint, False).IsEqualTo(SelPoint) = True Then
                        GetStartVertexOfStretchLine = i
                        StartPoint = acPLine.GetPoint2dAt(i)
                        EndPoint = acPLine.GetPoint2dAt(i + 1)
                        SegmentLine.Dispose()
                        Exit For
                    End If
                    SegmentLine.Dispose()
                Next
                acPLine.Dispose()
                acTrans.Commit()
            Catch EX As System.Exception
                acTrans.Abort()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Re-attaches one end of ConLine to the connection that end was linked to, when it has drifted
    ''' more than 0.01 from it. A zero-length end segment is simply moved onto the closest point of
    ''' the other connection. Otherwise an elbow vertex is added so the new leg is orthogonal, and
    ''' the end is slid along that leg to where it meets the other connection. If the leg never
    ''' meets it, a vertex at the closest point is added. Erased partners and unlinked ends are left
    ''' alone.
    ''' </summary>
    Private Sub ReConnectForStretch(ByVal acTrans As Transaction, ByVal ConLine As Polyline, Connect As Connection, ByVal isStartPoint As Boolean)
        Dim mTol As Tolerance = New Tolerance(0.01, 0.01)
        If isStartPoint = True Then
            ' Only links to connections are handled here; ends linked to symbols are not touched.
            If Connect.isStartContsToConnection = True AndAlso Not Connect.StartConnectedToConnectionID.IsErased Then
                Dim refPline As Polyline = acTrans.GetObject(Connect.StartConnectedToConnectionID, OpenMode.ForRead)

                Dim selPoint As Point3d = ConLine.StartPoint
                Dim reConnectPoint As Point3d = refPline.GetClosestPointTo(selPoint, False)
                If reConnectPoint.IsEqualTo(selPoint, mTol) = False Then
                    ' The end vertex coincides with its neighbour, so moving it keeps the
                    ' polyline's shape apart from the reattached point.
                    If selPoint.IsEqualTo(ConLine.GetPoint3dAt(1), mTol) = True Then
                        ConLine.SetPointAt(0, New Point2d(reConnectPoint.X, reConnectPoint.Y))
                    Else
                        Dim Checkangle As Boolean = False

                        ' A vertical first segment makes the elbow take the closest point's X and
                        ' the start's Y, otherwise the start's X and the closest point's Y.
                        ' Example: start (10,5) rising to (10,20), with the other connection along
                        ' y = 0 from x 0 to 5. The closest point is (5,0), the elbow (5,5) is
                        ' added, and (10,5)-(5,5) never meets y = 0. So (5,0) is added, giving
                        ' (5,0), (5,5), (10,5), (10,20).
                        If selPoint.GetVectorTo(ConLine.GetPoint3dAt(1)).IsParallelTo(Autodesk.AutoCAD.Geometry.Vector3d.YAxis) Then Checkangle = True

                        If Checkangle <> True Then
                            ConLine.AddVertexAt(0, New Point2d(selPoint.X, reConnectPoint.Y), 0, 0, 0)
                        Else
                            ConLine.AddVertexAt(0, New Point2d(reConnectPoint.X, selPoint.Y), 0, 0, 0)
                        End If

                        If ConLine.StartPoint.IsEqualTo(reConnectPoint, mTol) = False Then
                            Dim newLine As Line = New Line(selPoint, ConLine.StartPoint)
                            Dim Intersectpoints As Point3dCollection = New Point3dCollection
                            Dim intPtr1 As IntPtr
                            Dim intPtr2 As IntPtr
                            ' ExtendThis extends only the temporary line, so a hit must lie on the
                            ' other polyline itself. Of several hits, the one nearest the current
                            ' start wins.
                            newLine.IntersectWith(refPline, Intersect.ExtendThis, Intersectpoints, intPtr1, intPtr2)
                            If Intersectpoints.Count > 0 Then
                                Dim variableIndex As Integer = 0
                                Dim variableDistance As Double = ConLine.StartPoint.DistanceTo(Intersectpoints(0))
                                If Intersectpoints.Count > 1 Then
                                    For i = 1 To Intersectpoints.Count - 1
                                        If ConLine.StartPoint.DistanceTo(Intersectpoints(i)) < variableDistance Then
                                            variableIndex = i
                                            variableDistance = ConLine.StartPoint.DistanceTo(Intersectpoints(i))
                                        End If
                                    Next
                                End If
                                reConnectPoint = Intersectpoints(variableIndex)
                                ConLine.SetPointAt(0, New Point2d(reConnectPoint.X, reConnectPoint.Y))
                            Else
                                ConLine.AddVertexAt(0, New Point2d(reConnectPoint.X, reConnectPoint.Y), 0, 0, 0)
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' Mirror of the start branch for the last vertex. It uses the second-to-last vertex
            ' for the zero-length and direction tests and appends vertices at the end instead of
            ' inserting at 0.
            If Connect.isEndContsToConnection = True AndAlso Not Connect.EndConnectedToConnectionID.IsErased Then
                Dim selPoint As Point3d = ConLine.EndPoint
                Dim refPline As Polyline = acTrans.GetObject(Connect.EndConnectedToConnectionID, OpenMode.ForRead)

                Dim reConnectPoint As Point3d = refPline.GetClosestPointTo(selPoint, False)
                If reConnectPoint.IsEqualTo(selPoint, mTol) = False Then
                    If selPoint.IsEqualTo(ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 2), mTol) = True Then
                        ConLine.SetPointAt(ConLine.NumberOfVertices - 1, New Point2d(reConnectPoint.X, reConnectPoint.Y))
                    Else
                        Dim Checkangle As Boolean = False

                        If selPoint.GetVectorTo(ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 2)).IsParallelTo(Autodesk.AutoCAD.Geometry.Vector3d.YAxis) Then Checkangle = True
                        If Checkangle <> True Then
                            ConLine.AddVertexAt(ConLine.NumberOfVertices, New Point2d(selPoint.X, reConnectPoint.Y), 0, 0, 0)
                        Else
                            ConLine.AddVertexAt(ConLine.NumberOfVertices, New Point2d(reConnectPoint.X, selPoint.Y), 0, 0, 0)
                        End If

                        If ConLine.EndPoint.IsEqualTo(reConnectPoint, mTol) = False Then
                            Dim newLine As Line = New Line(selPoint, ConLine.EndPoint)
                            Dim Intersectpoints As Point3dCollection = New Point3dCollection
                            Dim intPtr1 As IntPtr
                            Dim intPtr2 As IntPtr
                            newLine.IntersectWith(refPline, Intersect.ExtendThis, Intersectpoints, intPtr1, intPtr2)
                            If Intersectpoints.Count > 0 Then
                                Dim variableIndex As Integer = 0
                                Dim variableDistance As Double = ConLine.EndPoint.DistanceTo(Intersectpoints(0))
                                If Intersectpoints.Count > 1 Then

                                    For i = 1 To Intersectpoints.Count - 1
                                        If ConLine.EndPoint.DistanceTo(Intersectpoints(i)) < variableDistance Then
                                            variableIndex = i
                                            variableDistance = ConLine.EndPoint.DistanceTo(Intersectpoints(i))
                                        End If
                                    Next

                                End If
                                reConnectPoint = Intersectpoints(variableIndex)
                                ConLine.SetPointAt(ConLine.NumberOfVertices - 1, New Point2d(reConnectPoint.X, reConnectPoint.Y))
                            Else
                                ConLine.AddVertexAt(ConLine.NumberOfVertices, New Point2d(reConnectPoint.X, reConnectPoint.Y), 0, 0, 0)
                            End If
                        End If
                    End If
                End If
                refPline.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' At each end linked to another connection, removes the end vertex when it exactly equals its
    ''' neighbour, so no zero-length end segment remains there. Ends linked to symbols are left as
    ''' they are.
    ''' </summary>
    Private Sub RemoveDuplicateEndVertexAtLineToLineCon(ByVal acPLine As Polyline, ByVal ContData As Connection)
        If ContData.isStartContsToConnection = True Then
            If acPLine.GetPoint2dAt(0).Equals(acPLine.GetPoint2dAt(1)) = True Then acPLine.RemoveVertexAt(0)
        End If
        If ContData.isEndContsToConnection = True Then
            If acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 1).Equals(acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 2)) = True Then acPLine.RemoveVertexAt(acPLine.NumberOfVertices - 1)
        End If
    End Sub
    ''' <summary>
    ''' Prepares the ends touched by the dragged segment. At a connection-linked end a zero-length
    ''' end segment is removed; at a symbol-linked end one is created by duplicating the end vertex.
    ''' Adding at the start shifts every index by one, so VertexToChange becomes 1. Example: a
    ''' two-vertex polyline dragged at segment 0 with its start on a symbol gets a third vertex;
    ''' VertexToChange 1 then equals NumberOfVertices - 2, so the end checks also apply.
    ''' </summary>
    Private Sub RemoveOrAddDuplicateVertexForStretch(ByVal acPLine As Polyline, ByVal ContData As Connection, ByRef VertexToChange As Integer)
        If VertexToChange = 0 Then
            If ContData.isStartContsToConnection = True Then
                If acPLine.GetPoint2dAt(0).Equals(acPLine.GetPoint2dAt(1)) = True Then acPLine.RemoveVertexAt(0)
            End If
            If ContData.isStartContsToSymbol = True Then

                If acPLine.GetPoint2dAt(0).Equals(acPLine.GetPoint2dAt(1)) = False Then
                    acPLine.AddVertexAt(0, acPLine.GetPoint2dAt(0), 0, 0, 0)
                    VertexToChange = 1
                End If
            End If
        End If
        ' Evaluated after any change at the start, so it uses the updated index and vertex count.
        If VertexToChange = acPLine.NumberOfVertices - 2 Then
            If ContData.isEndContsToConnection = True Then
                If acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 1).Equals(acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 2)) = True Then acPLine.RemoveVertexAt(acPLine.NumberOfVertices - 1)
            End If
            If ContData.isEndContsToSymbol = True Then
                If acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 1).Equals(acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 2)) = False Then
                    ' Inserting a copy before the last vertex leaves the original end point at
                    ' both of the final two positions.
                    acPLine.AddVertexAt(acPLine.NumberOfVertices - 1, acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 1), 0, 0, 0)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the stretch end rules to both ends without regard to a dragged segment. Removals at
    ''' connection-linked ends run first. Symbol-linked ends then get a duplicated end vertex when
    ''' they lack one, so after ResetCon the last two vertices at each symbol end are equal.
    ''' </summary>
    Private Sub RemoveAndAddVertexResetCon(ByVal acPLine As Polyline, ByVal ContData As Connection)
        If ContData.isStartContsToConnection = True Then
            If acPLine.GetPoint2dAt(0).Equals(acPLine.GetPoint2dAt(1)) = True Then acPLine.RemoveVertexAt(0)
        End If
        If ContData.isEndContsToConnection = True Then
            If acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 1).Equals(acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 2)) = True Then acPLine.RemoveVertexAt(acPLine.NumberOfVertices - 1)
        End If
        If ContData.isStartContsToSymbol = True Then
            If acPLine.GetPoint2dAt(0).Equals(acPLine.GetPoint2dAt(1)) = False Then
                acPLine.AddVertexAt(0, acPLine.GetPoint2dAt(0), 0, 0, 0)
            End If
        End If
        If ContData.isEndContsToSymbol = True Then
            If acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 1).Equals(acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 2)) = False Then
                acPLine.AddVertexAt(acPLine.NumberOfVertices - 1, acPLine.GetPoint2dAt(acPLine.NumberOfVertices - 1), 0, 0, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drag preview for a stretch. A four-vertex polyline (old start, new start, new end, old end)
    ''' shows the moved segment with legs back to its original vertices. Only the two new points
    ''' change while dragging, and the caller reads them through NewStartPoint and NewEndPoint after
    ''' Run returns OK.
    ''' </summary>
    Private Class StretchPolyLineJig
        Inherits DrawJig
        Private OldStartPoint As Point2d
        Private OldEndPoint As Point2d
        Private mvarNewStartPoint As Point2d
        Private mvarNewEndPoint As Point2d
        Private oResManager As VestLocalization.ResManager

        ''' <summary>
        ''' This preview polyline is never added to the database; it exists only to be drawn.
        ''' </summary>
        Private acPolyline As Polyline = New Polyline
        Private basePoint As Point3d
        Private NextPoint As Point3d
        Private StretchDirection As Vector2d
        Public Sub New(ByVal startPoint As Point2d, ByVal endPoint As Point2d, ByVal SelectedPoint As Point3d)
            acPolyline.SetDatabaseDefaults()
            OldStartPoint = startPoint
            OldEndPoint = endPoint
            basePoint = SelectedPoint
            ' The new points start equal to the old ones, so the preview begins as the original
            ' segment with zero-length legs.
            mvarNewStartPoint = OldStartPoint
            mvarNewEndPoint = OldEndPoint
            acPolyline.AddVertexAt(0, OldStartPoint, 0, 0, 0)
            acPolyline.AddVertexAt(1, mvarNewStartPoint, 0, 0, 0)
            acPolyline.AddVertexAt(2, mvarNewEndPoint, 0, 0, 0)
            acPolyline.AddVertexAt(3, OldEndPoint, 0, 0, 0)
            NextPoint = basePoint
            ' StretchDirection is the axis the segment moves along: a horizontal segment moves
            ' along Y and any other along X. Example: segment (0,0)-(10,0) with the cursor at
            ' (4,7) gives new points (0,7) and (10,7).
            StretchDirection = OldStartPoint.GetVectorTo(OldEndPoint)
            If StretchDirection.IsParallelTo(Vector2d.XAxis) Then
                StretchDirection = Vector2d.YAxis
            Else
                StretchDirection = Vector2d.XAxis
            End If
            oResManager = New VestLocalization.ResManager

        End Sub
        Public ReadOnly Property NewStartPoint As Point2d
            Get
                Return mvarNewStartPoint
            End Get
        End Property
        Public ReadOnly Property NewEndPoint As Point2d
            Get
                Return mvarNewEndPoint
            End Get
        End Property
        ''' <summary>
        ''' Starts the drag on the active editor and returns its status; the new points count only
        ''' when that status is OK.
        ''' </summary>
        Public Function Run() As PromptStatus
            Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim acEd As Editor = acDoc.Editor
            Dim pr As PromptResult = Nothing
            pr = acEd.Drag(Me)
            Return pr.Status
        End Function
        ''' <summary>
        ''' Returns NoChange when the cursor has not moved since the last sample, so the preview is
        ''' not redrawn. Otherwise both new points take the cursor's coordinate along
        ''' StretchDirection and keep their other coordinate. Input follows ortho mode, and the
        ''' rubber band starts at the pick point.
        ''' </summary>
        Protected Overrides Function Sampler(prompts As JigPrompts) As SamplerStatus
            Dim oPointJig As JigPromptPointOptions = New JigPromptPointOptions()
            oPointJig.UserInputControls = UserInputControls.GovernedByOrthoMode
            oPointJig.Message = vbLf & oResManager.GetString("SpecifyPoint")
            oPointJig.UseBasePoint = True
            oPointJig.BasePoint = basePoint

            Dim pr As PromptPointResult = prompts.AcquirePoint(oPointJig)
            Dim pt As Point3d = pr.Value
            If pt = NextPoint Then
                Return SamplerStatus.NoChange
            Else
                NextPoint = pt
                If StretchDirection.IsParallelTo(Vector2d.XAxis) Then
                    mvarNewStartPoint = New Point2d(NextPoint.X, OldStartPoint.Y)
                    mvarNewEndPoint = New Point2d(NextPoint.X, OldEndPoint.Y)
                Else
                    mvarNewStartPoint = New Point2d(OldStartPoint.X, NextPoint.Y)
                    mvarNewEndPoint = New Point2d(OldEndPoint.X, NextPoint.Y)
                End If
                acPolyline.SetPointAt(1, mvarNewStartPoint)
                acPolyline.SetPointAt(2, mvarNewEndPoint)
                ' The points are updated before the status is checked, so a cancelled sample still
                ' leaves the last cursor position in the properties. StretchConnection reads them
                ' only after an OK status.
                If pr.Status = PromptStatus.OK Then
                    Return SamplerStatus.OK
                Else
                    Return SamplerStatus.Cancel
                End If
            End If
        End Function

        ''' <summary>
        ''' Draws a clone of the preview polyline and then disposes the clone, leaving the working
        ''' polyline for the next sample.
        ''' </summary>
        Protected Overrides Function WorldDraw(draw As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean
            Dim acPLinetoDraw As Polyline = acPolyline.Clone()
            Dim drawbool As Boolean = draw.Geometry.Draw(acPLinetoDraw)
            acPLinetoDraw.Dispose()
            Return drawbool
        End Function
    End Class
End Class
