Imports System.Data.OleDb

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput

Imports HyDrawCAD_CommonFunction
Imports HyDrawCAD_JumpingReferance



Partial Public Class Connections

    'Connections XDatas

    ''' <summary>
    ''' Relinks this line's start and end against every other stored line in the same space.
    ''' Crossing points that need jumpers are added to JumperCenterPoints. Returns the IDs of lines
    ''' that actually intersect this one. If this line has no stored entry, the result is empty and
    ''' nothing is changed.
    ''' </summary>
    Public Function GetConnectionInfo(acPline As Polyline, ByRef JumperCenterPoints As Point3dCollection) As ObjectIdCollection
        ' Loop through all polylines in the drawing
        GetConnectionInfo = New ObjectIdCollection

        Dim CurrentConLine As Connection = Nothing

        'If there is contains existing connection line data then load it
        If ConnectionsCollection.ContainsKey(acPline.ObjectId) Then
            CurrentConLine = ConnectionsCollection.Item(acPline.ObjectId)
            ' Keeps the entry's ObjectId in step with its dictionary key.
            CurrentConLine.ObjectId = acPline.ObjectId
        Else
            ' Returns the empty collection created above without opening a transaction.
            Exit Function
        End If

        Dim IsConnectedToOtherLineToEndPoint As Boolean = False
        Dim IsConnectedToOtherLineToStartPoint As Boolean = False
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            ' Locking lets the transaction open objects even when no command holds the document
            ' lock.
            Using acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
                Try
                    ' The loop body may change Connection entries through Item(...) but must not
                    ' add, remove or assign dictionary entries. Doing so would invalidate this
                    ' enumeration. The write-back of CurrentConLine is therefore done after the
                    ' loop.
                    For Each item As KeyValuePair(Of ObjectId, Connection) In ConnectionsCollection
                        'Dont check if found same line or ID is not valid anymore, Probably the connection has been erased
                        If item.Key <> acPline.ObjectId And Not item.Key.IsErased Then

                            Dim acpline2 As Polyline = CType(acTrans.GetObject(item.Key, OpenMode.ForRead), Polyline)

                            'Check only if both lines are for same tab
                            If acpline2.BlockId.Equals(acPline.BlockId) Then

                                'Check if both line line is intersect with each other
                                If CanLineIntersectWith(acPline, acpline2, 0.05) Then

                                    Dim ColPoints As New Point3dCollection
                                    IntersectWith(acPline, acpline2, ColPoints)

                                    Try
                                        If ColPoints.Count > 0 Then

                                            For Each item3 In ColPoints

                                                ' A start link is recorded only when this line's
                                                ' start lies within 0.01 of the hit and the hit is
                                                ' not exactly an end of the other line. In other
                                                ' words, this line ends on the other line's body (a
                                                ' T joint). Ends meeting ends fall to the jumper
                                                ' branch below, where hits on the other line's
                                                ' vertices are skipped.
                                                Dim IntersectionPoint As Point3d = item3

                                                'If the start point of the line is intersect then it can be end of original line
                                                If acPline.StartPoint.DistanceTo(IntersectionPoint) < 0.01 And acpline2.StartPoint.IsEqualTo(IntersectionPoint) = False And acpline2.EndPoint.IsEqualTo(IntersectionPoint) = False Then

                                                    'Check whether that connection line is end on symbol if yes then dont
                                                    If CurrentConLine.isStartContsToSymbol = False Then

                                                        Dim CanOverwriteConnection As Boolean = True

                                                        'Check whether already another line is connected on it
                                                        'If is the connected and found line is close to working line then overwrite it
                                                        If CurrentConLine.isStartContsToConnection AndAlso Not CurrentConLine.StartConnectedToConnectionID.IsErased Then

                                                            Dim acOtherLine As Polyline = CType(acTrans.GetObject(CurrentConLine.StartConnectedToConnectionID, OpenMode.ForRead), Polyline)


                                                            'If start point of connection line is close to another connected line then dont overwrite it
                                                            If acpline2.ObjectId <> acOtherLine.ObjectId AndAlso CanLineIntersectWith(acPline, acOtherLine, 0.05) Then

                                                                Dim ColPoints2 As New Point3dCollection
                                                                IntersectWith(acPline, acOtherLine, ColPoints2)

                                                                If ColPoints2.Count > 0 Then

                                                                    'If intersection point are not on end points then
                                                                    If acPline.StartPoint.DistanceTo(acOtherLine.StartPoint) > 0.01 And acPline.StartPoint.DistanceTo(acOtherLine.EndPoint) > 0.01 Then
                                                                        ' The existing link is kept when the two lines still
                                                                        ' intersect and this start is more than 0.01 from
                                                                        ' both ends of the old partner, i.e. the start still
                                                                        ' sits on the old partner's body. So the first line
                                                                        ' found on the body keeps the link.
                                                                        CanOverwriteConnection = False 'do not overwrite the existing connection
                                                                    End If
                                                                End If

                                                            End If


                                                            ' Start links live in the partner's From lists and
                                                            ' end links in its To lists. This line is dropped
                                                            ' from the old partner's From lists before it is
                                                            ' added to the new one. That keeps this start listed
                                                            ' by at most one partner.
                                                            If CanOverwriteConnection Then
                                                                'Remove current line from other connected line from the collection
                                                                ConnectionsCollection.Item(CurrentConLine.StartConnectedToConnectionID).RemoveFromConnectID(acPline.ObjectId)
                                                                ConnectionsCollection.Item(CurrentConLine.StartConnectedToConnectionID).RemoveFromConnectPoint(acPline.ObjectId)
                                                            End If

                                                        End If

                                                        ' When acpline2 is the old partner itself, the flag
                                                        ' stays True. The line is removed and added back
                                                        ' with the new intersection point.
                                                        If CanOverwriteConnection Then

                                                            'Save the current found line start point is connected to this new line number
                                                            CurrentConLine.StartConnectedToConnectionID = item.Key

                                                            'Collect other found line also to make a collections so it can be easy to modify if from any end other point is moves
                                                            ConnectionsCollection.Item(item.Key).AddFromConnectID(acPline.ObjectId)
                                                            ConnectionsCollection.Item(item.Key).AddFromConnectPoint(acPline.ObjectId, IntersectionPoint)

                                                            ' Setting this flag keeps the start link from being
                                                            ' cleared after the loop.
                                                            IsConnectedToOtherLineToStartPoint = True
                                                        End If

                                                    End If

                                                    'If the end point of the line is intersect then it can be end of original line
                                                ElseIf acPline.EndPoint.DistanceTo(IntersectionPoint) < 0.01 And acpline2.StartPoint.IsEqualTo(IntersectionPoint) = False And acpline2.EndPoint.IsEqualTo(IntersectionPoint) = False Then


                                                    Dim CanOverwriteConnection As Boolean = True
                                                    'Check whether that connection line is end on symbol if yes then dont
                                                    If CurrentConLine.isEndContsToSymbol = False Then

                                                        'Check whether already another line is connected on it
                                                        'If is the connected and found line is close to working line then overwrite it
                                                        If CurrentConLine.isEndContsToConnection AndAlso Not CurrentConLine.EndConnectedToConnectionID.IsErased Then

                                                            Dim acOtherLine As Polyline = CType(acTrans.GetObject(CurrentConLine.EndConnectedToConnectionID, OpenMode.ForRead), Polyline)

                                                            'If end point of connection line is close to another connected line then dont overwrite it
                                                            If acpline2.ObjectId <> acOtherLine.ObjectId AndAlso CanLineIntersectWith(acPline, acOtherLine, 0.05) Then

                                                                Dim ColPoints2 As New Point3dCollection
                                                                IntersectWith(acPline, acOtherLine, ColPoints2)

                                                                If ColPoints2.Count > 0 Then

                                                                    'If intersection point are not on end points then
                                                                    If acPline.EndPoint.DistanceTo(acOtherLine.StartPoint) > 0.01 And acPline.EndPoint.DistanceTo(acOtherLine.EndPoint) > 0.01 Then
                                                                        CanOverwriteConnection = False 'do not overwrite the existing connection
                                                                    End If
                                                                End If


                                                            End If


                                                            ' Mirrors the start branch, using the partner's To
                                                            ' lists.
                                                            If CanOverwriteConnection Then
                                                                'Remove current line from other connected line from the collection
                                                                ConnectionsCollection.Item(CurrentConLine.EndConnectedToConnectionID).RemoveToConnectID(acPline.ObjectId)
                                                                ConnectionsCollection.Item(CurrentConLine.EndConnectedToConnectionID).RemoveToConnectPoint(acPline.ObjectId)
                                                            End If

                                                        End If

                                                        If CanOverwriteConnection Then

                                                            'Save the current found line end point is connected to this new line number
                                                            CurrentConLine.EndConnectedToConnectionID = item.Key

                                                            'Collect other found line also to make a collections so it can be easy to modify if from any end other point is moves
                                                            ConnectionsCollection.Item(item.Key).AddToConnectID(acPline.ObjectId)
                                                            ConnectionsCollection.Item(item.Key).AddToConnectPoint(acPline.ObjectId, IntersectionPoint)

                                                            IsConnectedToOtherLineToEndPoint = True
                                                        End If

                                                    End If


                                                Else
                                                    'Check whether line is joining inbetween some other line
                                                    'If the intersect point is not start vertex or end vertex then its inbetween
                                                    'Case: When line is inbetween then intersect point should not be vertices of other line
                                                    If IntersectPoinOnVertex(acpline2, IntersectionPoint) = False Then

                                                        'Check whether that line is inclined
                                                        'isLineInclinedAt(acPline, IntersectionPoint) = True = Means that IntersectionPoint is not on start or end point of Pline but it is inclined
                                                        Dim IsCurrentLineInclined As Boolean = isLineInclinedAt(acPline, IntersectionPoint)
                                                        Dim IsOtherLineInclined As Boolean = isLineInclinedAt(acpline2, IntersectionPoint)

                                                        ' This reduces to "the other line is not inclined
                                                        ' here": the current line's state only matters when
                                                        ' the other line is inclined. A jumper is added
                                                        ' whenever the other line is not inclined. When both
                                                        ' are inclined, it is added only if
                                                        ' IsThisTheLastLineDrawn agrees. When only the other
                                                        ' line is inclined, no jumper is added.
                                                        If (Not IsOtherLineInclined And Not IsCurrentLineInclined) Or (Not IsOtherLineInclined) Then
                                                            'If other line is not inclined and the current line if inclined then it must not be a line joint somewhere in the middle of other line
                                                            JumperCenterPoints.Add(IntersectionPoint)

                                                        ElseIf IsOtherLineInclined And IsCurrentLineInclined Then
                                                            'If all line are inclined then it mean its trying to connect in the middle of the other line
                                                            If IsThisTheLastLineDrawn(acDocument, acTrans, acPline.ObjectId, acpline2.ObjectId) Then
                                                                JumperCenterPoints.Add(IntersectionPoint)
                                                            End If

                                                        End If

                                                    End If

                                                End If

                                            Next


                                            'Collect other found line also to make a collections so it can be easy to modify if from any end other point is moves
                                            GetConnectionInfo.Add(acpline2.ObjectId)

                                        End If
                                    Catch ex As Exception
                                    End Try

                                End If

                                'Clear the temp line
                                acpline2.Dispose()

                            End If

                        Else
                            'Release the connection if it points to the found line
                            If CurrentConLine.isEndContsToConnection Then
                                ' This branch runs for this line itself and for erased keys. A
                                ' link to an erased line is dropped here so the cleanup after the
                                ' loop does not open an erased object.
                                If CurrentConLine.EndConnectedToConnectionID = item.Key Then
                                    ConnectionsCollection.Item(acPline.ObjectId).RemoveToConnectID(CurrentConLine.EndConnectedToConnectionID)
                                    ConnectionsCollection.Item(acPline.ObjectId).RemoveToConnectPoint(CurrentConLine.EndConnectedToConnectionID)
                                    CurrentConLine.EndConnectedToConnectionID = Nothing
                                End If
                            End If

                            If CurrentConLine.isStartContsToConnection Then
                                If CurrentConLine.StartConnectedToConnectionID = item.Key Then
                                    ConnectionsCollection.Item(acPline.ObjectId).RemoveFromConnectID(CurrentConLine.StartConnectedToConnectionID)
                                    ConnectionsCollection.Item(acPline.ObjectId).RemoveFromConnectPoint(CurrentConLine.StartConnectedToConnectionID)
                                    CurrentConLine.StartConnectedToConnectionID = Nothing
                                End If
                            End If
                        End If
                    Next

                    ' A side with no partner found in this scan loses its old link. The partner's
                    ' To lists are updated before the ID is cleared, since the ID is needed to
                    ' find that partner.
                    If Not IsConnectedToOtherLineToEndPoint Then

                        If CurrentConLine.isEndContsToConnection Then
                            ConnectionsCollection.Item(CurrentConLine.EndConnectedToConnectionID).RemoveToConnectID(acPline.ObjectId)
                            ConnectionsCollection.Item(CurrentConLine.EndConnectedToConnectionID).RemoveToConnectPoint(acPline.ObjectId)
                        End If

                        CurrentConLine.EndConnectedToConnectionID = Nothing
                    End If

                    ' Same rule for the start side, using the From lists.
                    If Not IsConnectedToOtherLineToStartPoint Then

                        If CurrentConLine.isStartContsToConnection Then
                            ConnectionsCollection.Item(CurrentConLine.StartConnectedToConnectionID).RemoveFromConnectID(acPline.ObjectId)
                            ConnectionsCollection.Item(CurrentConLine.StartConnectedToConnectionID).RemoveFromConnectPoint(acPline.ObjectId)
                        End If

                        CurrentConLine.StartConnectedToConnectionID = Nothing

                    End If

                    ' Symbols are checked only when at least one end has no line link.
                    ' CheckForConnectionWithSymbol clears all port and symbol IDs first. When both
                    ' ends are line-linked, those IDs keep their earlier values.
                    If IsConnectedToOtherLineToEndPoint = False Or IsConnectedToOtherLineToStartPoint = False Then
                        Call CheckForConnectionWithSymbol(CurrentConLine, acPline, acTrans)
                    End If

                    ' The transaction only reads, so Commit just ends it. Abort on an exception
                    ' does not undo dictionary changes already made in the loop.
                    acTrans.Commit()
                Catch ex As Exception
                    acTrans.Abort()
                End Try
            End Using
        End Using

        ' This runs even when the scan threw, because the exception was caught above. Any partial
        ' changes to CurrentConLine are therefore stored.
        ConnectionsCollection.Item(acPline.ObjectId) = CurrentConLine

    End Function

    ''' <summary>
    ''' Read-only query that returns same-space lines intersecting acPline. It does not require
    ''' acPline to have a stored entry and changes no links.
    ''' </summary>
    Public Function GetConnectedConnectionInfo(acPline As Polyline) As ObjectIdCollection
        ' Loop through all polylines in the drawing
        GetConnectedConnectionInfo = New ObjectIdCollection

        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()

            Using acDocLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
                Try

                    For Each item As KeyValuePair(Of ObjectId, Connection) In ConnectionsCollection

                        'Dont check if found same line or ID is not valid anymore, Probably the connection has been erased
                        If item.Key = acPline.ObjectId Or item.Key.IsErased Then Continue For

                        Dim acpline2 As Polyline = CType(acTrans.GetObject(item.Key, OpenMode.ForRead), Polyline)

                        'If both line line is not for same tab then dont check
                        If acpline2.BlockId.Equals(acPline.BlockId) = False Then Continue For

                        'Check if both line line is intersect with each other
                        If Not CanLineIntersectWith(acPline, acpline2, 0.05) Then
                            ' Disposed here because Continue For skips the Dispose at the end of
                            ' the loop.
                            acpline2.Dispose()
                            Continue For
                        End If

                        Dim ColPoints As New Point3dCollection
                        IntersectWith(acPline, acpline2, ColPoints)

                        Try
                            If ColPoints.Count > 0 Then
                                'Collect other found line also to make a collections so it can be easy to modify if from any end other point is moves
                                GetConnectedConnectionInfo.Add(acpline2.ObjectId)
                            End If
                        Catch ex As Exception

                        End Try


                        'Clear the temp line
                        acpline2.Dispose()

                    Next

                    acTrans.Commit()
                Catch ex As Exception
                    acTrans.Abort()
                End Try
            End Using

        End Using
    End Function

    ''' <summary>
    ''' True when pt is within 0.01 of any vertex, ends included. Example: for vertices (0,0),
    ''' (10,0), (10,5), the point (10,0.005) gives True. A polyline with no vertices gives False.
    ''' </summary>
    Private Function IntersectPoinOnVertex(Pline As Polyline, pt As Point3d) As Boolean
        For i As Integer = 0 To Pline.NumberOfVertices - 1
            If pt.DistanceTo(Pline.GetPoint3dAt(i)) < 0.01 Then Return True

        Next
        Return False
    End Function


    ''' <summary>
    ''' Resets port and symbol IDs first, so an end that no longer touches a symbol loses its stale
    ''' link. Child IDs are not reset here; they change only when a sub-system port is found.
    ''' </summary>
    Public Sub CheckForConnectionWithSymbol(ByRef ConLineData As Connection, acPline As Polyline, acTrans As Transaction)
        Dim IsStartingPointConnected As Boolean = False
        Dim IsEndingPointConnected As Boolean = False

        ConLineData.EndConnectedToPortID = Nothing
        ConLineData.StartConnectedToPortID = Nothing
        ConLineData.EndConnectedToSymbolID = Nothing
        ConLineData.StartConnectedToSymbolID = Nothing

        For Each item As KeyValuePair(Of ObjectId, SymbolData) In SymbolsCollection

            If item.Key.IsErased Then Continue For

            If item.Value.IntersectWith(acPline) Then

                Dim StartPointConnectedToID As ObjectId = Nothing
                Dim EndPointConnectedToID As ObjectId = Nothing
                Dim OutDescription As String = String.Empty
                Dim OutPortConnectionType As String = String.Empty
                Dim OutPortType As String = String.Empty
                Dim OutEndDescription As String = String.Empty
                Dim OutEndPortConnectionType As String = String.Empty
                Dim OutEndPortType As String = String.Empty

                Dim blkRef As BlockReference = CType(acTrans.GetObject(item.Key, OpenMode.ForRead), BlockReference)

                If blkRef.BlockId.Equals(acPline.BlockId) = False Then Continue For

                Dim StartPortChildID As New ObjectId
                Dim EndPortChildID As New ObjectId

                Dim IsConnected As Boolean

                Dim IsSubSystem As Boolean = False
                ' Sub-system ports are searched only outside reference-edit mode. In
                ' reference-edit mode IsConnected stays False, so the symbol is skipped.
                If IsValidSubSystem(blkRef) Then
                    If Not IsRefEditMode(Me.acDocument) Then
                        IsSubSystem = True
                        IsConnected = getConnectedSymbolPortID(acTrans, acPline, blkRef, True, StartPointConnectedToID, EndPointConnectedToID, OutPortType, OutPortConnectionType, OutDescription, OutEndPortType, OutEndPortConnectionType, OutEndDescription, StartPortChildID, EndPortChildID)
                    End If
                Else
                    IsConnected = getConnectedSymbolPortID(acTrans, acPline, blkRef, False, StartPointConnectedToID, EndPointConnectedToID, OutPortType, OutPortConnectionType, OutDescription, OutEndPortType, OutEndPortConnectionType, OutEndDescription, Nothing, Nothing)
                End If

                If IsConnected Then

                    If Not StartPointConnectedToID.IsNull Then

                        ConLineData.StartConnectedToPortID = StartPointConnectedToID
                        ConLineData.StartConnectedToSymbolID = item.Key
                        If IsSubSystem Then ConLineData.StartConnectedToChildID = StartPortChildID
                        IsStartingPointConnected = True

                        ' Blank values do not overwrite port data stored earlier.
                        If OutDescription.Trim <> "" Then ConLineData.StartPortApplicationType = OutDescription
                        If OutPortConnectionType.Trim <> "" Then ConLineData.StartPortConnectionType = OutPortConnectionType
                        If OutPortType.Trim <> "" Then ConLineData.StartPortType = OutPortType

                        ' A symbol port at an end replaces any line link at that end. The old
                        ' partner's From lists are updated before the ID is cleared.
                        If ConLineData.isStartContsToConnection Then

                            'Remove current line from other connected line from the collection
                            ConnectionsCollection.Item(ConLineData.StartConnectedToConnectionID).RemoveFromConnectID(acPline.ObjectId)
                            ConnectionsCollection.Item(ConLineData.StartConnectedToConnectionID).RemoveFromConnectPoint(acPline.ObjectId)

                        End If

                        ConLineData.StartConnectedToConnectionID = Nothing

                    End If

                    If Not EndPointConnectedToID.IsNull Then

                        ConLineData.EndConnectedToPortID = EndPointConnectedToID
                        ConLineData.EndConnectedToSymbolID = item.Key
                        If IsSubSystem Then ConLineData.EndConnectedToChildID = EndPortChildID
                        IsEndingPointConnected = True

                        If OutEndDescription.Trim <> "" Then ConLineData.EndPortApplicationType = OutEndDescription
                        If OutEndPortConnectionType.Trim <> "" Then ConLineData.EndPortConnectionType = OutEndPortConnectionType
                        If OutEndPortType.Trim <> "" Then ConLineData.EndPortType = OutEndPortType

                        ' Same rule for the end, using the partner's To lists.
                        If ConLineData.isEndContsToConnection Then

                            'Remove current line from other connected line from the collection
                            ConnectionsCollection.Item(ConLineData.EndConnectedToConnectionID).RemoveToConnectID(acPline.ObjectId)
                            ConnectionsCollection.Item(ConLineData.EndConnectedToConnectionID).RemoveToConnectPoint(acPline.ObjectId)

                        End If

                        ConLineData.EndConnectedToConnectionID = Nothing

                    End If

                End If

                blkRef.Dispose()

            End If
            ' The scan stops once both ends are found. Until then a later symbol matching the same
            ' end overwrites the earlier one.
            If IsEndingPointConnected And IsStartingPointConnected Then Exit For

        Next

    End Sub

    Public Sub RemoveSymbol(SymbolID As ObjectId)
        'If contains existing Symbol data then remove it
        If SymbolsCollection.ContainsKey(SymbolID) Then SymbolsCollection.Remove(SymbolID)
    End Sub

    ''' <summary>
    ''' Only this entry is removed. Other lines' From and To lists are not updated here.
    ''' </summary>
    Public Sub RemoveConnection(LineID As ObjectId)
        'If contains existing connection data then remove it
        If ConnectionsCollection.ContainsKey(LineID) Then ConnectionsCollection.Remove(LineID)
    End Sub

    ''' <summary>
    ''' Opening each line for write and flagging its graphics as modified makes it redraw. Erased
    ''' lines are skipped.
    ''' </summary>
    Public Sub RegenerateConnections()
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                For Each item As KeyValuePair(Of ObjectId, Connection) In ConnectionsCollection

                    If item.Key.IsErased Then Continue For

                    Dim acpline As Polyline = CType(acTrans.GetObject(item.Key, OpenMode.ForWrite), Polyline)
                    acpline.RecordGraphicsModified(True) 'Helps re-draw properly
                    ' The object is downgraded to read before Dispose so it closes without a
                    ' pending write.
                    acpline.DowngradeOpen()
                    acpline.Dispose()

                Next
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the JumpingReference XData as XML into the class-level endpoint fields. Element names
    ''' match case-insensitively, and values are stored upper-cased. A field whose element is absent
    ''' keeps its previous value. Malformed XML makes Parse throw out of this method.
    ''' </summary>
    Private Sub ReadConnectionXData(acTrans As Transaction, ConnID As ObjectId)
        Dim acpline As Polyline = CType(acTrans.GetObject(ConnID, OpenMode.ForRead), Polyline)

        Dim JumpRefXData As ResultBuffer = acpline.GetXDataForApplication("JumpingReference")
        If Not JumpRefXData Is Nothing Then
            Dim XStr As String = GetStrFromBuffer(JumpRefXData)

            Dim doc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(XStr)
            ' Only the first JumpingReference element is read.
            Dim Conns As System.Xml.Linq.XElement = doc.Descendants("JumpingReference").ElementAtOrDefault(0)
            If Conns IsNot Nothing Then
                For Each item As System.Xml.Linq.XElement In Conns.Elements

                    If item.Name.LocalName.ToUpperInvariant() = "STARTPOINTNAME" Then
                        StartPointName = item.Value.ToString.ToUpperInvariant
                    ElseIf item.Name.LocalName.ToUpperInvariant() = "ENDPOINTNAME" Then
                        EndPointName = item.Value.ToString.ToUpperInvariant
                    ElseIf item.Name.LocalName.ToUpperInvariant() = "STARTPOINTALIGNMENT" Then
                        StartPointAlignment = item.Value.ToString.ToUpperInvariant
                    ElseIf item.Name.LocalName.ToUpperInvariant() = "ENDPOINTALIGNMENT" Then
                        EndPointAlignment = item.Value.ToString.ToUpperInvariant
                    ElseIf item.Name.LocalName.ToUpperInvariant() = "STARTPOINTHANDLE" Then
                        StartPointHandle = item.Value.ToString.ToUpperInvariant
                    ElseIf item.Name.LocalName.ToUpperInvariant() = "ENDPOINTHANDLE" Then
                        EndPointHandle = item.Value.ToString.ToUpperInvariant
                    End If
                Next


            End If
        End If



    End Sub

End Class
