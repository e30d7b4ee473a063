' Gathers connection polylines from the active drawing in several ways: the pickfirst set, a
' single validated pick, a window selection, or a search for polylines whose ends meet a given
' one. It also reshapes connection polylines by squaring diagonal segments into horizontal and
' vertical runs and by dropping redundant vertices. Selection routines open and close their own
' transactions and report through ByRef collections or IDs, with a Boolean saying whether anything
' usable was found. The geometry routines edit the Polyline they are given in place, so the caller
' must already have it open for write inside its own transaction. SelectConnectionsForALine sets
' the module field oJoinTolerance, which stays set for later callers, and smaller helpers resolve
' layers, snap numbers to line weights, strip unit words and find which side of a symbol a point
' faces.
Imports HyDrawCAD2024_Utility
Imports VestLocalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Module PublicFunctions
#Region "Declarations"
#End Region

#Region "Selection of connections"
    ''' <summary>
    ''' Select Active connections
    ''' </summary>
    Friend Function getActiveSelectedConnections(ByVal acDoc As Document, ByRef objIdCol As ObjectIdCollection) As Boolean
        ' Reads the pickfirst set instead of prompting, so it only finds something when objects
        ' were selected before the command started. Non-polylines and polylines that
        ' IsValidConnection rejects are skipped silently. IDs are appended to the caller's
        ' collection, which is not cleared first, so IDs already in it also make the result True.
        Dim strArrayObjId() As ObjectId
        Dim objIdSelection() As ObjectId
        Dim isConnSelected As Boolean = False

        If acDoc Is Nothing Then
            acDoc = Core.Application.DocumentManager.MdiActiveDocument
        End If

        Try

            ' SelectImplied reports OK only when a pickfirst set exists. Any other status returns
            ' False at once, and the Finally block still runs.
            Dim acSSPrompt As PromptSelectionResult = acDoc.Editor.SelectImplied()

            If acSSPrompt.Status = PromptStatus.OK Then
                strArrayObjId = acSSPrompt.Value.GetObjectIds()
                acDoc.Editor.SetImpliedSelection(objIdSelection)
            Else
                Return False
            End If

            If strArrayObjId IsNot Nothing Then
                Using objTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction()

                    Try

                        For Each objId As ObjectId In strArrayObjId
                            Dim objEnt As Entity = objTrans.GetObject(objId, OpenMode.ForRead)
                            If TypeOf objEnt Is Polyline Then
                                If IsValidConnection(objEnt) Then
                                    Dim plCon As Polyline = DirectCast(objEnt, Polyline)
                                    objIdCol.Add(objId)
                                End If
                            End If
                        Next
                        objTrans.Commit()
                    Catch ex As Exception
                        ' If opening one object fails, the transaction is aborted, but IDs added
                        ' before the failure stay in objIdCol, and the count check below still
                        ' decides the result.
                        objTrans.Abort()
                    End Try
                End Using

                If objIdCol.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            strArrayObjId = Nothing
            acDoc.Editor.SetImpliedSelection(objIdSelection)
        End Try

    End Function
    ''' <summary>
    ''' Asks the user to select a connection. The user selected connection then passes to the rest of the command.
    ''' </summary>
    Friend Function SelectAConnection(ByVal acDoc As Document, ByRef LineID As ObjectId, ByRef PickedPoint As Point3d, _
                               Optional ByVal Prompt As String = "") As Boolean
        ' Prompts again and again until the user picks a polyline that IsValidConnection accepts,
        ' or cancels. LineID and PickedPoint are written on every successful pick, so after a
        ' cancel they can still hold an earlier rejected pick; only the return value tells the
        ' caller whether they are usable.
        Dim CancelCom As Boolean = False
        Dim res As Boolean = False
        Dim objResManager As New ResManager
        If Prompt Is String.Empty Then
            Prompt = objResManager.GetString("PromptoptionSelectAConnection")
        End If
        Dim options As New PromptEntityOptions(vbLf & Prompt & "")
        options.SetRejectMessage(objResManager.GetString("InvalidSelection"))
        ' Only lightweight Polyline entities can be picked. Anything else gets the reject message
        ' inside GetEntity, and the prompt repeats there without returning.
        options.AddAllowedClass(GetType(Polyline), True)
        ' The loop ends when res turns True on a valid pick, or when CancelCom is set because
        ' GetEntity returned any status other than OK, such as Esc or an empty Enter.
        While ((res = False) And (CancelCom = False))
            Dim Result As PromptEntityResult = acDoc.Editor.GetEntity(options)
            If Result.Status = PromptStatus.OK Then
                PickedPoint = Result.PickedPoint
                Using trans As OpenCloseTransaction = acDoc.Database.TransactionManager.StartOpenCloseTransaction()
                    Try
                        LineID = Result.ObjectId
                        Dim oLine As Polyline = trans.GetObject(LineID, OpenMode.ForRead)
                        res = IsValidConnection(oLine)
                        oLine.Dispose()
                        trans.Commit()
                    Catch
                        trans.Abort()
                    End Try
                End Using
                If res = False Then
                    acDoc.Editor.WriteMessage(objResManager.GetString("InvalidSelection") & vbLf)
                End If
            Else
                CancelCom = True
            End If
        End While
        Return res
    End Function

    Public Function RemoveUnit(ByVal Str As String) As Double
        ' A unit word is stripped by keeping the text before the first space, so "12.5 mm" gives
        ' 12.5. Text without a space, or without these unit words, goes to CDbl whole, and CDbl
        ' parses with the current culture.
        If Str.Contains("mm") Or Str.Contains("inch") Or Str.Contains("MM") Or Str.Contains("INCH") Then
            Return CDbl(Str.Split(" ")(0))
        Else
            Return CDbl(Str)
        End If
    End Function

    Friend Function GetLayerID(ByVal acDocument As Document, _
                      ByVal acTrans As Transaction, ByVal LayerName As String) As ObjectId
        ' Returns the ID of the named layer, creating it with default properties when it is
        ' absent. The table is opened for read and upgraded only when a record must be added, so
        ' in that case acTrans must allow writes and the caller must commit it for the new layer
        ' to persist.
        Dim acLyrTbl As LayerTable
        acLyrTbl = acTrans.GetObject(acDocument.Database.LayerTableId, OpenMode.ForRead)

        If acLyrTbl.Has(LayerName) = False Then
            Dim acLyrTblRec As New LayerTableRecord()
            acLyrTblRec.Name = LayerName
            acLyrTbl.UpgradeOpen()
            Dim acLyrId As ObjectId = acLyrTbl.Add(acLyrTblRec)
            acTrans.AddNewlyCreatedDBObject(acLyrTblRec, True)

            Return acLyrId
        Else
            Return acLyrTbl(LayerName)
        End If

    End Function

    Friend Function SelectLineWeight(ByVal Value As Double) As LineWeight
        ' Snaps a number to a standard LineWeight by testing rising upper bounds in order, and the
        ' first bound the value is below wins. From 0.05 upward, each weight covers its own value
        ' up to the next standard value; for example, 0.27 fails every test until Value < 0.3 and
        ' returns LineWeight025, and anything at or above 2.11 returns LineWeight211.
        If Value.Equals(0) And Value < 0.05 Then
            Return LineWeight.LineWeight000
        ElseIf Value.Equals(0.05) Or Value < 0.09 Then
            Return LineWeight.LineWeight005
        ElseIf Value.Equals(0.09) Or Value < 0.13 Then
            Return LineWeight.LineWeight009
        ElseIf Value.Equals(0.13) Or Value < 0.15 Then
            Return LineWeight.LineWeight013
        ElseIf Value.Equals(0.15) Or Value < 0.18 Then
            Return LineWeight.LineWeight015
        ElseIf Value.Equals(0.18) Or Value < 0.2 Then
            Return LineWeight.LineWeight018
        ElseIf Value.Equals(0.1) Or Value < 0.25 Then
            Return LineWeight.LineWeight020
        ElseIf Value.Equals(0.25) Or Value < 0.3 Then
            Return LineWeight.LineWeight025
        ElseIf Value.Equals(0.3) Or Value < 0.35 Then
            Return LineWeight.LineWeight030
        ElseIf Value.Equals(0.35) Or Value < 0.4 Then
            Return LineWeight.LineWeight035
        ElseIf Value.Equals(0.4) Or Value < 0.5 Then
            Return LineWeight.LineWeight040
        ElseIf Value.Equals(0.5) Or Value < 0.53 Then
            Return LineWeight.LineWeight050
        ElseIf Value.Equals(0.53) Or Value < 0.6 Then
            Return LineWeight.LineWeight053
        ElseIf Value.Equals(0.6) Or Value < 0.7 Then
            Return LineWeight.LineWeight060
        ElseIf Value.Equals(0.7) Or Value < 0.8 Then
            Return LineWeight.LineWeight070
        ElseIf Value.Equals(0.8) Or Value < 0.9 Then
            Return LineWeight.LineWeight080
        ElseIf Value.Equals(0.9) Or Value < 1.0 Then
            Return LineWeight.LineWeight090
        ElseIf Value.Equals(1.0) Or Value < 1.06 Then
            Return LineWeight.LineWeight100
        ElseIf Value.Equals(1.06) Or Value < 1.2 Then
            Return LineWeight.LineWeight106
        ElseIf Value.Equals(1.2) Or Value < 1.4 Then
            Return LineWeight.LineWeight120
        ElseIf Value.Equals(1.4) Or Value < 1.58 Then
            Return LineWeight.LineWeight140
        ElseIf Value.Equals(1.58) Or Value < 2.0 Then
            Return LineWeight.LineWeight158
        ElseIf Value.Equals(2.0) Or Value < 2.11 Then
            Return LineWeight.LineWeight200
        ElseIf Value.Equals(2.11) Or Value > 2.11 Then
            Return LineWeight.LineWeight211
        Else 'Set default value
            Return LineWeight.LineWeight020
        End If
    End Function

    Friend Sub RemoveColinearLines(ByVal acPLine As Polyline)
        ' Removes redundant interior vertices in place. A vertex whose two neighbours lie on one
        ' straight line through it, within 0.01, is deleted. A vertex equal to a neighbour is
        ' deleted only when it is neither at index 1 nor the second-to-last vertex. The first and
        ' last vertices are never examined, so the end points stay put.
        Dim NumOfVer As Integer = acPLine.NumberOfVertices
        Dim tol As New Tolerance(0.01, 0.01)
        If NumOfVer > 2 Then
            ' The For bound is fixed when the loop starts, so the vertex count is read again on
            ' each pass, and the loop stops once removals have shortened the polyline.
            For i As Integer = 1 To acPLine.NumberOfVertices - 2 Step 1
                NumOfVer = acPLine.NumberOfVertices
                If i > NumOfVer - 2 Then Exit For

                Dim Pt As Point2d
                Pt = acPLine.GetPoint2dAt(i)
                ' Neighbours are compared using copies rounded to 7 decimals; the polyline's own
                ' coordinates are not changed by this.
                Pt = New Point2d(Math.Round(acPLine.GetPoint2dAt(i).X, 7), Math.Round(acPLine.GetPoint2dAt(i).Y, 7))
                Dim Pt1 As Point2d = acPLine.GetPoint2dAt(i + 1)
                Pt1 = New Point2d(Math.Round(acPLine.GetPoint2dAt(i + 1).X, 7), Math.Round(acPLine.GetPoint2dAt(i + 1).Y, 7))
                Dim Pt2 As Point2d = acPLine.GetPoint2dAt(i - 1)
                Pt2 = New Point2d(Math.Round(acPLine.GetPoint2dAt(i - 1).X, 7), Math.Round(acPLine.GetPoint2dAt(i - 1).Y, 7))
                Dim Dir1 As Vector2d = Pt.GetVectorTo(Pt2).GetNormal
                Dim Dir As Vector2d = Pt.GetVectorTo(Pt1).GetNormal
                If Pt.IsEqualTo(Pt1) Or Pt.IsEqualTo(Pt2) Then
                    If i > 1 And i < NumOfVer - 2 Then
                        acPLine.RemoveVertexAt(i)
                        ' Stepping i back by one makes Next land on the same index again, which
                        ' now holds the vertex that followed the removed one.
                        i = i - 1
                    End If
                ElseIf Dir.IsParallelTo(Dir1, tol) Then
                    ' When three vertices are in line, Pt→Pt2 and Pt→Pt1 point in opposite
                    ' directions, and IsParallelTo counts that as parallel. For (0,0), (5,0),
                    ' (10,0) at i = 1 the vectors are (-1,0) and (1,0), so (5,0) is removed.
                    acPLine.RemoveVertexAt(i)
                    i = i - 1
                End If

            Next
        End If
    End Sub

    Public Function SelectConnectionsWithArcs(ByVal acDoc As Document, ByRef ObjIdCollection As ObjectIdCollection) As Boolean
        ' Collects the polylines, arcs and lines from the user's selection and drops all other
        ' objects. The ByRef collection is replaced with a new one, so anything the caller had in
        ' it is discarded.
        ObjIdCollection = New ObjectIdCollection()
        Dim objResManager As New ResManager
        Dim objTVSpecCriteria(1) As TypedValue
        objTVSpecCriteria.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 0)
        objTVSpecCriteria.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, ConXdataAppName), 1)
        Dim psoConnection As New PromptSelectionOptions()
        psoConnection.MessageForAdding = "Select connections"
        psoConnection.AllowDuplicates = False
        Dim psrConnection As PromptSelectionResult = acDoc.Editor.GetSelection(psoConnection)
        If psrConnection.Status = PromptStatus.OK Then
            Dim objIds() As ObjectId = psrConnection.Value.GetObjectIds()
            Dim objTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction()
            Try
                For Each objId As ObjectId In objIds
                    Dim objEnt As Entity = objTrans.GetObject(objId, OpenMode.ForRead)
                    If TypeOf objEnt Is Polyline Then
                        ObjIdCollection.Add(objId)
                    End If
                    If TypeOf objEnt Is Arc Then
                        ObjIdCollection.Add(objId)
                    End If
                    If TypeOf objEnt Is Line Then
                        ObjIdCollection.Add(objId)
                    End If
                Next
                objTrans.Commit()
                If ObjIdCollection.Count > 0 Then
                    Return True
                End If
                ' Reached when the selection held nothing usable, so the localized
                ' invalid-selection message is shown. A cancelled prompt skips this and returns
                ' False without a message.
                acDoc.Editor.WriteMessage(objResManager.GetString("InvalidSelection") & vbCrLf)
                Return False
            Catch ex As Exception
                objTrans.Abort()
                Return False
            Finally
                ' The transaction is not in a Using block, so this Finally disposes it on every
                ' path, including the Return statements inside the Try.
                objTrans.Dispose()
                objResManager = Nothing
            End Try
        End If
        Return False
    End Function

    Public Function SelectConnections(ByVal acDoc As Document, ByRef ObjIdCollection As ObjectIdCollection) As Boolean
        ' Follows the same flow as SelectConnectionsWithArcs but keeps only open polylines. Closed
        ' polylines, arcs and lines are dropped, and the prompt text comes from the localized
        ' resources.
        ObjIdCollection = New ObjectIdCollection()
        Dim objResManager As New ResManager
        Dim objTVSpecCriteria(1) As TypedValue
        objTVSpecCriteria.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 0)
        objTVSpecCriteria.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, ConXdataAppName), 1)
        Dim psoConnection As New PromptSelectionOptions()
        psoConnection.MessageForAdding = objResManager.GetString("SelectConnections")
        psoConnection.AllowDuplicates = False
        Dim psrConnection As PromptSelectionResult = acDoc.Editor.GetSelection(psoConnection)
        If psrConnection.Status = PromptStatus.OK Then
            Dim objIds() As ObjectId = psrConnection.Value.GetObjectIds()
            Dim objTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction()
            Try
                For Each objId As ObjectId In objIds
                    Dim objEnt As Entity = objTrans.GetObject(objId, OpenMode.ForRead)
                    If TypeOf objEnt Is Polyline Then
                        Dim plCon As Polyline = DirectCast(objEnt, Polyline)
                        If plCon.Closed = False Then
                            ObjIdCollection.Add(objId)
                        End If
                    End If
                Next
                objTrans.Commit()
                If ObjIdCollection.Count > 0 Then
                    Return True
                End If
                acDoc.Editor.WriteMessage(objResManager.GetString("InvalidSelection") & vbCrLf)
                Return False
            Catch ex As Exception
                objTrans.Abort()
                Return False
            Finally
                objTrans.Dispose()
                objResManager = Nothing
            End Try
        End If
        Return False
    End Function
#End Region

#Region "Selection of connections for a line"

    ''' <summary>
    ''' Select one connection and connections are connected to it if the selected connection starts and end point is connected to another connections endpoint.
    ''' </summary>
    Public Function SelectConnectionsForALine(ByVal acDoc As Document, ByVal oConnection As Polyline, ByRef ObjIdCollection As ObjectIdCollection, Optional ByVal ObjSettingsutility As HyDrawCAD2024_Utility.Settings = Nothing) As Boolean
        ' The connections manager is asked first. Only when it yields no IDs does the code fall
        ' back to scanning the drawing for lightweight polylines that carry extended data
        ' registered under ConXdataAppName.
        ConnectionsManager.GetAllConnections(acDoc).SelectConnectionsForALine(acDoc, oConnection, ObjIdCollection)

        If ObjIdCollection.Count > 0 Then
            Return True
        Else
            Dim psrConnection As PromptSelectionResult
            Dim objTVSpecCriteria(1) As TypedValue
            objTVSpecCriteria.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 0)
            objTVSpecCriteria.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, ConXdataAppName), 1)
            Dim acSelFtr As New SelectionFilter(objTVSpecCriteria)

            ' SelectAll applies the filter without prompting, so the fallback needs no user input.
            psrConnection = acDoc.Editor.SelectAll(acSelFtr)

            If psrConnection.Status = PromptStatus.OK Then
                Dim objIds() As ObjectId = psrConnection.Value.GetObjectIds()
                Using objTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction()
                    Try

                        If objIds.Length > 0 Then
                            ' Settings are read from the drawing only when the caller passed none;
                            ' passing them avoids that read on every call.
                            If ObjSettingsutility Is Nothing Then
                                ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDoc)
                            End If
                            If ObjSettingsutility.DrawingUnit = Settings.EnumUnitType.Feet Then
                                ' Endpoints count as joined when they are within twice this value,
                                ' which is 0.2 for inch drawings and 5.08 mm otherwise. The value
                                ' stays in the module field for later callers.
                                oJoinTolerance = 0.1
                            Else
                                oJoinTolerance = 2.54
                            End If

                            For Each ocnId As ObjectId In objIds
                                ' The given connection is itself in the SelectAll result when it
                                ' carries the same extended data, so it is skipped by ID. The
                                ' LWPOLYLINE filter means every other ID opens as a Polyline for
                                ' the CType.
                                If oConnection.ObjectId.Equals(ocnId) = False Then
                                    Dim oConn As Polyline = CType(objTrans.GetObject(ocnId, OpenMode.ForRead), Polyline)
                                    ' Any of the four end pairings counts, so the direction of
                                    ' either polyline does not matter. With the 2.54 tolerance the
                                    ' limit is 5.08, so a connection ending at (100,0) joins one
                                    ' starting at (104,3), which is 5 units away.
                                    If (oConnection.StartPoint.DistanceTo(oConn.StartPoint) <= (2 * oJoinTolerance)) Or (oConnection.StartPoint.DistanceTo(oConn.EndPoint) <= (2 * oJoinTolerance)) Or (oConnection.EndPoint.DistanceTo(oConn.StartPoint) <= (2 * oJoinTolerance)) Or (oConnection.EndPoint.DistanceTo(oConn.EndPoint) <= (2 * oJoinTolerance)) Then
                                        ObjIdCollection.Add(ocnId)
                                    End If
                                End If
                            Next
                        End If
                        objTrans.Commit()
                    Catch ex As Exception
                        ' Any failure aborts and returns False, even when some IDs were already
                        ' added to the collection.
                        objTrans.Abort()
                        Return False
                    End Try

                    If ObjIdCollection.Count > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            Else
                Return False
            End If
        End If


    End Function

    ''' <summary>
    ''' Select one connection and all connections are connected to it if the selected connection starts or end point is connected to another connections start point or end point and the start point or end point is in between of the selected connections start point and end point.
    ''' </summary>
    Public Sub SelectAllConnectionsForALine(ByVal acDoc As Document, ByVal oConnection As Polyline, ByRef ObjIdCollection As ObjectIdCollection)
        ' Delegates entirely to the connections manager, which fills ObjIdCollection; unlike
        ' SelectConnectionsForALine there is no fallback search.
        ConnectionsManager.GetAllConnections(acDoc).SelectAllConnectionsForALine(acDoc, oConnection, ObjIdCollection)
    End Sub

#End Region

    Public Sub ChangeConnectionToRightAngle1(ByVal acPLine As Polyline)
        ' Squares diagonal segments in place, using a 0.01 tolerance for the axis test. The For
        ' bound is fixed at the starting vertex count, so vertices pushed past that count by
        ' insertions are not visited.
        Dim tol As New Tolerance(0.01, 0.01)
        Dim NumOfVer As Integer = acPLine.NumberOfVertices
        For i As Integer = 0 To acPLine.NumberOfVertices - 2 Step 1
            Dim Pt As Point2d = acPLine.GetPoint2dAt(i)
            Dim Pt1 As Point2d = acPLine.GetPoint2dAt(i + 1)
            If Pt.IsEqualTo(Pt1) = False Then
                Dim Dir As Vector2d = Pt.GetVectorTo(Pt1).GetNormal
                If (Dir.IsParallelTo(Vector2d.XAxis, tol) = False) And (Dir.IsParallelTo(Vector2d.YAxis, tol) = False) Then
                    ' The first segment gets a new elbow vertex that runs along the longer axis
                    ' first. For example, (0,0) to (10,3) gets (10,0), giving a horizontal run and
                    ' then a vertical one, and both original vertices stay where they were.
                    If i = 0 Or (i = NumOfVer - 2 And i + 2 < NumOfVer) Then
                        If Math.Abs(Pt.X - Pt1.X) > Math.Abs(Pt.Y - Pt1.Y) Then
                            acPLine.AddVertexAt(i + 1, New Point2d(Pt1.X, Pt.Y), 0, 0, 0)
                        Else
                            acPLine.AddVertexAt(i + 1, New Point2d(Pt.X, Pt1.Y), 0, 0, 0)
                        End If
                    Else
                        Dim Pt2 As Point2d = acPLine.GetPoint2dAt(i - 1)
                        Dim Dir1 As Vector2d = Pt.GetVectorTo(Pt2).GetNormal

                        ' Other diagonal segments are squared by moving a vertex so that the
                        ' incoming segment keeps its direction. After a horizontal segment, vertex
                        ' i keeps its Y and takes Pt1's X, so the outgoing run becomes vertical.
                        If Dir1.IsParallelTo(Vector2d.XAxis, tol) Then
                            ' When the segment is second-to-last, vertex i+1 is moved instead and
                            ' its old position is inserted again after it. That keeps the
                            ' segment's ends fixed and adds a vertical step followed by a
                            ' horizontal one.
                            If (acPLine.NumberOfVertices - 1) = i + 2 Then
                                acPLine.SetPointAt(i + 1, New Point2d(Pt.X, Pt1.Y))
                                acPLine.AddVertexAt(i + 2, Pt1, 0, 0, 0)
                            Else
                                acPLine.SetPointAt(i, New Point2d(Pt1.X, Pt.Y))
                            End If
                        Else
                            ' This mirrors the branch above for a vertical incoming segment. The
                            ' added step goes horizontal first, or vertex i slides vertically to
                            ' Pt1's Y so the outgoing run becomes horizontal.
                            If (acPLine.NumberOfVertices - 1) = i + 2 Then
                                acPLine.SetPointAt(i + 1, New Point2d(Pt1.X, Pt.Y))
                                acPLine.AddVertexAt(i + 2, Pt1, 0, 0, 0)
                            Else
                                acPLine.SetPointAt(i, New Point2d(Pt.X, Pt1.Y))
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    '''  This function works to change the polyline to right angles or orthgonal polyline
    ''' </summary>
    Public Sub ChangeConnectionToRightAngle(ByVal acPLine As Polyline)
        ' When the last two vertices coincide, the count used for the half-way split is reduced by
        ' one; the polyline itself keeps both vertices.
        Dim NumOfVer As Integer = acPLine.NumberOfVertices
        Dim Pt1 As Point2d = acPLine.GetPoint2dAt(NumOfVer - 1)
        Dim Pt2 As Point2d = acPLine.GetPoint2dAt(NumOfVer - 2)
        If Pt1.IsEqualTo(Pt2) = True Then
            NumOfVer = NumOfVer - 1
        End If
        ' AddVertexAt lengthens the polyline, so the bound is read again on every pass and
        ' the segments pushed along by a new elbow are squared too.
        Dim i As Integer = 0
        Do While i <= acPLine.NumberOfVertices - 2
            Dim Pt As Point2d = acPLine.GetPoint2dAt(i)
            Dim Pt_1 As Point2d = acPLine.GetPoint2dAt(i + 1)
            If Pt.IsEqualTo(Pt_1) = False Then
                Dim Dir As Vector2d = Pt.GetVectorTo(Pt_1).GetNormal
                ' The axis test uses the global default tolerance rather than the explicit 0.01
                ' used by ChangeConnectionToRightAngle1.
                If (Dir.IsParallelTo(Vector2d.XAxis) = False) And (Dir.IsParallelTo(Vector2d.YAxis) = False) Then
                    ' Segments whose start index is in the first half of NumOfVer get an inserted
                    ' elbow, and later ones move vertex i. NumOfVer / 2 is floating division and
                    ' NumOfVer is not updated as elbows are added, so with 5 vertices the indices
                    ' 0, 1 and 2 pass i <= 2.5.
                    If i = 0 Or i <= (NumOfVer / 2) Then

                        ' The elbow runs along the longer axis first, so (0,0) to (3,10) gets
                        ' (0,10), a vertical run and then a horizontal one. The next pass meets
                        ' the new axis-aligned segment that starts at the elbow and leaves it
                        ' alone.
                        If Math.Abs(Pt.X - Pt_1.X) > Math.Abs(Pt.Y - Pt_1.Y) Then
                            acPLine.AddVertexAt(i + 1, New Point2d(Pt_1.X, Pt.Y), 0, 0, 0)
                        Else
                            acPLine.AddVertexAt(i + 1, New Point2d(Pt.X, Pt_1.Y), 0, 0, 0)
                        End If
                    Else
                        ' After a horizontal incoming segment, vertex i keeps its Y and takes
                        ' Pt_1's X, so the outgoing segment becomes vertical; otherwise vertex i
                        ' keeps its X and takes Pt_1's Y. The incoming segment keeps its direction
                        ' but changes length.
                        Dim Pt_2 As Point2d = acPLine.GetPoint2dAt(i - 1)
                        Dim Dir1 As Vector2d = Pt.GetVectorTo(Pt_2).GetNormal

                        If Dir1.IsParallelTo(Vector2d.XAxis) Then
                            acPLine.SetPointAt(i, New Point2d(Pt_1.X, Pt.Y))
                        Else
                            acPLine.SetPointAt(i, New Point2d(Pt.X, Pt_1.Y))
                        End If
                    End If
                End If
            End If
            i += 1
        Loop
    End Sub
    Public Sub ChangeConnectionToRightAngleFoRerouting(ByVal acPLine As Polyline, ByVal oTol As Double)
        ' NumOfVer is the raw count here; unlike ChangeConnectionToRightAngle, a doubled end
        ' vertex is not discounted. oTol sets how close an elbow may come to the following vertex
        ' before the other elbow is chosen.
        Dim NumOfVer As Integer = acPLine.NumberOfVertices

        ' As in ChangeConnectionToRightAngle, the bound is read again on every pass.
        Dim i As Integer = 0
        Do While i <= acPLine.NumberOfVertices - 2
            Dim Pt As Point2d = acPLine.GetPoint2dAt(i)
            Dim Pt1 As Point2d = acPLine.GetPoint2dAt(i + 1)

            If Pt.IsEqualTo(Pt1) = False Then
                Dim Dir As Vector2d = Pt.GetVectorTo(Pt1).GetNormal

                If (Dir.IsParallelTo(Vector2d.XAxis) = False) And (Dir.IsParallelTo(Vector2d.YAxis) = False) Then
                    If i = 0 Or i <= (NumOfVer / 2) Then

                        If Math.Abs(Pt.X - Pt1.X) > Math.Abs(Pt.Y - Pt1.Y) Then
                            Dim Pt_Next As New Point2d(Pt1.X, Pt.Y)
                            Dim Pt_N As Point2d = If(i + 2 < acPLine.NumberOfVertices, acPLine.GetPoint2dAt(i + 2), Pt_Next)
                            ' If the usual elbow would sit within oTol of the following vertex on
                            ' either axis, but more than 0.01 away, the other elbow is used, to
                            ' avoid a short jog. With oTol 1, Pt (0,0), Pt1 (10,3) and a following
                            ' vertex at (10.5,5), the elbow becomes (0,3). A diagonal last segment
                            ' has no following vertex and gets the usual elbow.
                            If (Math.Abs(Pt_Next.X - Pt_N.X) < oTol And Math.Abs(Pt_Next.X - Pt_N.X) > 0.01) Or (Math.Abs(Pt_Next.Y - Pt_N.Y) < oTol And Math.Abs(Pt_Next.Y - Pt_N.Y) > 0.01) Then
                                acPLine.AddVertexAt(i + 1, New Point2d(Pt.X, Pt1.Y), 0, 0, 0)
                            Else
                                acPLine.AddVertexAt(i + 1, New Point2d(Pt1.X, Pt.Y), 0, 0, 0)
                            End If
                        Else
                            ' This mirrors the branch above for a mainly vertical segment, with
                            ' the usual elbow at (Pt.X, Pt1.Y) and the alternative at (Pt1.X,
                            ' Pt.Y). With oTol 1, Pt (0,0), Pt1 (3,10) and a following vertex at
                            ' (5,10.5), the Y gap is 0.5, so the elbow becomes (3,0).
                            Dim Pt_Next As New Point2d(Pt.X, Pt1.Y)
                            Dim Pt_N As Point2d = If(i + 2 < acPLine.NumberOfVertices, acPLine.GetPoint2dAt(i + 2), Pt_Next)
                            If (Math.Abs(Pt_Next.X - Pt_N.X) < oTol And Math.Abs(Pt_Next.X - Pt_N.X) > 0.01) Or (Math.Abs(Pt_Next.Y - Pt_N.Y) < oTol And Math.Abs(Pt_Next.Y - Pt_N.Y) > 0.01) Then
                                acPLine.AddVertexAt(i + 1, New Point2d(Pt1.X, Pt.Y), 0, 0, 0)
                            Else
                                acPLine.AddVertexAt(i + 1, New Point2d(Pt.X, Pt1.Y), 0, 0, 0)
                            End If
                        End If
                    Else
                        ' Second-half segments are handled as in ChangeConnectionToRightAngle, by
                        ' sliding vertex i along the incoming segment's axis; oTol is not used
                        ' here.
                        Dim Pt_2 As Point2d = acPLine.GetPoint2dAt(i - 1)
                        Dim Dir1 As Vector2d = Pt.GetVectorTo(Pt_2).GetNormal
                        If Dir1.IsParallelTo(Vector2d.XAxis) Then
                            acPLine.SetPointAt(i, New Point2d(Pt1.X, Pt.Y))
                        Else
                            acPLine.SetPointAt(i, New Point2d(Pt.X, Pt1.Y))
                        End If
                    End If
                End If
            End If
            i += 1
        Loop

    End Sub
    Friend Function GetDirectionWrToSymbol(ByVal Point As Point3d, ByVal SymbolExtents As Extents3d) As Vector3d
        ' Picks the unit axis that points out of the side of the extents nearest the point, by
        ' comparing distances to the four lines through the box sides. For extents (0,0)-(10,4)
        ' and the point (11,2), the distances are 1 to XMax, 11 to XMin and 2 to each Y side, so
        ' +X is returned.
        Dim DiffFromSym_XMax As Double = Math.Abs(Point.X - SymbolExtents.MaxPoint.X)
        Dim DiffFromSym_XMin As Double = Math.Abs(Point.X - SymbolExtents.MinPoint.X)
        Dim DiffFromSym_YMax As Double = Math.Abs(Point.Y - SymbolExtents.MaxPoint.Y)
        Dim DiffFromSym_YMin As Double = Math.Abs(Point.Y - SymbolExtents.MinPoint.Y)

        ' The comparisons are strict, so ties fall through to later branches. A point equally far
        ' from the right side and the top gets +Y, and when neither X side is strictly nearest and
        ' the Y distances are equal, the result is -Y.
        If DiffFromSym_XMax < DiffFromSym_XMin And DiffFromSym_XMax < DiffFromSym_YMax And DiffFromSym_XMax < DiffFromSym_YMin Then
            Return Vector3d.XAxis
        ElseIf DiffFromSym_XMin < DiffFromSym_YMax And DiffFromSym_XMin < DiffFromSym_YMin Then
            Return Vector3d.XAxis.Negate
        ElseIf DiffFromSym_YMax < DiffFromSym_YMin Then
            Return Vector3d.YAxis
        Else
            Return Vector3d.YAxis.Negate
        End If
    End Function
End Module
