Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports ObdeVex.PublicFunctions
Imports HyDrawCAD_InsertSymbol
Partial Public Class ConnectionsManager
    Implements IExtensionApplication


    ' Declare and Initialize the Globalized Per Document Connection Lists
    ' ********************************************************************
    ' Per Document Connections Dictionary
    ' ********************************************************************

    ' Updating Ports on the Envelope line
    ' ***********************************
    Sub UpdatePortOnEnvLine(EnvelopeID As ObjectId, ByVal oConProp As ConnectionProperties)
        Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()

        Dim EnvelopeAppName = "EnvelopeData"

        Try
            Dim oBlkRef As BlockReference

            ' Selecting all the Ports in the drawing
            Dim PortIds As ObjectIdCollection = SelectAllPorts(acDocument, Objsymbolprop)


            ' Select the given Main Parent Envelop Line
            Dim ComponentPgLine As Polyline = acTrans.GetObject(EnvelopeID, OpenMode.ForRead)

            Dim OpDirection As Boolean
            Dim EnvelopID_String As String = String.Empty
            ' Declared outside the loop, so a port whose xdata lacks one of the codes keeps the
            ' value read for the previous port. The start value 5 matches none of the position
            ' branches below, so CloseLine and CloseBorder then stay as new, empty lines.
            Dim PortPosition As Integer = 5
            Dim FoundPortPosition As Integer
            Dim EnvelopeXData As ResultBuffer

            For Each ID As ObjectId In PortIds

                oBlkRef = acTrans.GetObject(ID, OpenMode.ForRead)
                EnvelopeXData = oBlkRef.GetXDataForApplication(EnvelopeAppName)

                Dim oBoundary As Polyline = CreateBoundary(oBlkRef.GeometryExtentsBestFit())

                If EnvelopeXData IsNot Nothing Then

                    For Each typedVal As TypedValue In EnvelopeXData
                        ' 1000 holds the envelope handle, 1040 the side code (0 top, 1 bottom, 2
                        ' left, 4 right) and 1041 the direction flag. They are written in this
                        ' order further down in this method, where a port found by
                        ' CheckPortEnvelopIntersection gets its envelope data.
                        If typedVal.TypeCode = DxfCode.ExtendedDataAsciiString Then

                            EnvelopID_String = typedVal.Value.ToString()

                        End If

                        If typedVal.TypeCode = DxfCode.ExtendedDataReal Then

                            PortPosition = typedVal.Value

                        End If

                        If typedVal.TypeCode = DxfCode.ExtendedDataDist Then

                            OpDirection = typedVal.Value

                        End If

                    Next

                    Dim CompoStr As String
                    ' While a reference is being edited, the handle compared is the child
                    ' entity's, which is found from the parent's origin.
                    If IsRefEditMode(acDocument) Then
                        Dim ChildEnt As Entity
                        ChildEnt = ReadChildDataUsingParentOrigin(ComponentPgLine, acDocument)
                        CompoStr = ChildEnt.Handle.Value
                    Else
                        CompoStr = EnvelopeID.Handle.Value
                    End If
                    ' Only ports whose stored envelope handle equals this envelope's handle value,
                    ' compared as decimal text, are snapped. That is the same form the handle is
                    ' written in further down, when a port is attached to this envelope.
                    If EnvelopID_String = CompoStr Then

                        Dim MovedToAPosion As Boolean = False
                        ' Only the first four vertices are read, taken as the corners of a
                        ' rectangle. The envelope must have at least four.
                        Dim acLineObjInters() As Line = {New Line(ComponentPgLine.GetPoint3dAt(0), ComponentPgLine.GetPoint3dAt(1)), New Line(ComponentPgLine.GetPoint3dAt(1), ComponentPgLine.GetPoint3dAt(2)),
                                                         New Line(ComponentPgLine.GetPoint3dAt(2), ComponentPgLine.GetPoint3dAt(3)), New Line(ComponentPgLine.GetPoint3dAt(3), ComponentPgLine.GetPoint3dAt(0))}

                        Dim TorB As New List(Of Line)
                        Dim RorL As New List(Of Line)

                        ' Edges whose ends differ by no more than 0.1 units in Y count as
                        ' horizontal, and by 0.1 in X as vertical. The envelope must give exactly
                        ' two of each, or TorB(1)/RorL(1) throws and every port change is aborted.
                        For index As Integer = 0 To 3
                            If Abs(acLineObjInters(index).StartPoint.Y - acLineObjInters(index).EndPoint.Y) <= 0.1 Then
                                TorB.Add(acLineObjInters(index))
                            ElseIf Abs(acLineObjInters(index).StartPoint.X - acLineObjInters(index).EndPoint.X) <= 0.1 Then
                                RorL.Add(acLineObjInters(index))
                            End If
                        Next index
                        Dim acIntersecColl As New Point3dCollection
                        Dim LineDic As New Dictionary(Of String, Line)
                        'On TorB find the line with higher Y  call it TopLine other is called BottomLine 

                        If TorB(0).StartPoint.Y > TorB(1).EndPoint.Y Then 'if True then TorB(0) is Top 
                            LineDic.Add("TOP", TorB(0))
                            LineDic.Add("BOTTOM", TorB(1))
                        Else
                            LineDic.Add("TOP", TorB(1))
                            LineDic.Add("BOTTOM", TorB(0))
                        End If
                        'On RorL find the line with higher X  call it RightLine other is called LeftLine 

                        If RorL(0).StartPoint.X > RorL(1).EndPoint.X Then 'if True then RorL(0) is right
                            LineDic.Add("RIGHT", RorL(0))
                            LineDic.Add("LEFT", RorL(1))
                        Else
                            LineDic.Add("RIGHT", RorL(1))
                            LineDic.Add("LEFT", RorL(0))
                        End If
                        Dim CloseLine As New Line
                        Dim CloseBorder As New Line
                        ' Top and bottom ports get a vertical probe from the insertion point, and
                        ' left and right ports a horizontal one. ExtendThis stretches only the
                        ' probe, so a hit needs the port to lie within the border's span. Example:
                        ' a port at (5,12) and a top edge from (0,10) to (10,10) meet at (5,10),
                        ' so the port moves by (0,-2).
                        If PortPosition = 0 Then 'Top 
                            Dim connLineP2 As New Point3d(oBlkRef.Position.X, oBlkRef.Position.Y + 1, 0)
                            CloseLine = New Line(oBlkRef.Position, connLineP2)
                            CloseBorder = LineDic("TOP")
                        ElseIf PortPosition = 1 Then 'Bottom

                            Dim connLineP2 As New Point3d(oBlkRef.Position.X, oBlkRef.Position.Y + 1, 0)
                            CloseLine = New Line(oBlkRef.Position, connLineP2)
                            CloseBorder = LineDic("BOTTOM")

                        ElseIf PortPosition = 2 Then ' Left
                            Dim connLineP2 As New Point3d(oBlkRef.Position.X + 1, oBlkRef.Position.Y, 0)
                            CloseLine = New Line(oBlkRef.Position, connLineP2)
                            CloseBorder = LineDic("LEFT")

                        ElseIf PortPosition = 4 Then ' Right
                            Dim connLineP2 As New Point3d(oBlkRef.Position.X + 1, oBlkRef.Position.Y, 0)
                            CloseLine = New Line(oBlkRef.Position, connLineP2)
                            CloseBorder = LineDic("RIGHT")

                        End If
                        acIntersecColl = New Point3dCollection

                        CloseLine.IntersectWith(CloseBorder, Intersect.ExtendThis, acIntersecColl, IntPtr.Zero, IntPtr.Zero)

                        If acIntersecColl.Count > 0 Then
                            oBlkRef.UpgradeOpen()

                            ' Moves the insertion point onto the hit point on the border before
                            ' the symbol is turned to match the side.
                            Dim ForwardTransform As Matrix3d = Matrix3d.Displacement(oBlkRef.Position.GetVectorTo(acIntersecColl(0)))
                            oBlkRef.TransformBy(ForwardTransform)

                            AllignedWithPort(ComponentPgLine, oBlkRef, OpDirection, PortPosition)
                            oBlkRef.DowngradeOpen()
                            MovedToAPosion = True
                        End If


                        ' A linked port that cannot reach its side keeps only the application name
                        ' in its xdata. This drops its envelope handle, position and direction.
                        If MovedToAPosion = False Then
                            If EnvelopeXData IsNot Nothing Then
                                oBlkRef.UpgradeOpen()
                                oBlkRef.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, EnvelopeAppName))
                                EnvelopeXData.Dispose()
                            End If
                        End If


                    End If

                Else
                    ' Ports with no envelope data are attached only when their extents boundary
                    ' crosses one of this envelope's sides. The side code and alignment come back
                    ' ByRef.
                    Dim bMoved As Boolean = CheckPortEnvelopIntersection(ComponentPgLine, oBlkRef, FoundPortPosition, OpDirection)
                    If bMoved Then
                        Dim NewEnvelopeXData As New ResultBuffer
                        NewEnvelopeXData.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, EnvelopeAppName))
                        NewEnvelopeXData.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, ComponentPgLine.ObjectId.Handle.Value))
                        NewEnvelopeXData.Add(New TypedValue(DxfCode.ExtendedDataReal, FoundPortPosition))
                        NewEnvelopeXData.Add(New TypedValue(DxfCode.ExtendedDataDist, OpDirection))

                        Dim acRegAppTbl As RegAppTable
                        ' Get the identifier of the RegAppTable from the currenct working database.
                        Dim sRAppTblID As ObjectId
                        sRAppTblID = acDocument.Database.RegAppTableId

                        acRegAppTbl = sRAppTblID.GetObject(OpenMode.ForWrite)

                        ' The application name must be in the RegAppTable before xdata for it can
                        ' be attached to an entity.
                        If acRegAppTbl.Has(NewEnvelopeXData.AsArray()(0).Value) = False Then
                            Dim acRegAppTblRcd As RegAppTableRecord
                            ' Create new RegAppTable record with the application name.
                            acRegAppTblRcd = New RegAppTableRecord With {.Name = NewEnvelopeXData.AsArray()(0).Value}

                            ' Add the new RegAppTable record to the RegAppTable and to the transaction.
                            acRegAppTbl.Add(acRegAppTblRcd)
                            acTrans.AddNewlyCreatedDBObject(acRegAppTblRcd, True)
                        End If
                        oBlkRef.UpgradeOpen()

                        oBlkRef.XData = NewEnvelopeXData
                    End If
                End If
                oBoundary.Dispose()
            Next ID

            ' Connection lines tied to the ports are updated only after every port has been moved.
            ' The document must already have an entry in PerDocConnections, or the whole update is
            ' aborted.
            Dim curComp As Connections = PerDocConnections(acDocument)
            curComp.UpdatedLinesConenctedToSymbols(PortIds, Nothing, "", Nothing, oConProp)


            ' Marks the envelope's graphics as changed so it is redrawn with the moved ports.
            ComponentPgLine.UpgradeOpen()
            ComponentPgLine.RecordGraphicsModified(True)
            ComponentPgLine.DowngradeOpen()
            acTrans.Commit()

            oBlkRef = Nothing
        Catch ex As System.Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try


    End Sub

    ' This retrieves the relavant Unit Operation ID Value from modelspace for Ref Edit
    ' *******************************************************************************
    Private Function oEntOriginalHandle(oEnt As Entity)

        Dim HandleXData As ResultBuffer = oEnt.GetXDataForApplication("ComponentHandleStr")
        If Not HandleXData Is Nothing Then
            For Each typedVal As TypedValue In HandleXData
                Try

                    ' The 1004 chunk holds XML text. A value that fails to parse or has no
                    ' SymbolID element is skipped, and an empty string is returned when none
                    ' succeeds.
                    If typedVal.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                        Dim tmp As String = ByteArrayToStr(typedVal.Value)
                        Dim buffer As XDocument = XDocument.Parse(tmp)
                        Return buffer.Descendants("SymbolID").ElementAtOrDefault(0).Value
                    End If
                Catch ex As System.Exception
                End Try

            Next
        End If
        Return String.Empty
    End Function


    ' Checking the Intersection Between the Port and Envelope
    ' *******************************************************
    Private Function CheckPortEnvelopIntersection(EnvelopeLine As Polyline, oPortBlockRef As BlockReference, ByRef oPosion As Integer, ByRef MiddleAlligned As Boolean, Optional ByRef oPosionLine As Line = Nothing, Optional ByRef EnvelopeAntiClock As Boolean = False) As Boolean
        'this method finds if the port is intersecting with the envelope and if so, where is it intersecting? using 0,1,2,4 determine the corresponding location
        'this method is created in order to move the port to the unit Op if it is not connected to the UnitOp Env
        Dim acLineObjInters() As Line = {New Line(EnvelopeLine.GetPoint3dAt(0), EnvelopeLine.GetPoint3dAt(1)), New Line(EnvelopeLine.GetPoint3dAt(1), EnvelopeLine.GetPoint3dAt(2)), New Line(EnvelopeLine.GetPoint3dAt(2), EnvelopeLine.GetPoint3dAt(3)),
                                         New Line(EnvelopeLine.GetPoint3dAt(3), EnvelopeLine.GetPoint3dAt(0))}

        Dim acIntersecColl As Point3dCollection

        Dim pInt1 As IntPtr = IntPtr.Zero
        Dim pInt2 As IntPtr = IntPtr.Zero

        Dim PtopW As Point3d
        Dim Pbottom As Point3d
        Dim oBoundary As Polyline

        ' With no block reference, the cached extents are used. While the cached max point is
        ' still the default origin, no intersection is reported.
        If oPortBlockRef Is Nothing Then
            'we will do this for the data that are selected from the table
            If PreviousBlkRefGmaxP = New Point3d() Then Return False
            PtopW = PreviousBlkRefGmaxP
            Pbottom = PreviousBlkRefGminP
            oBoundary = PreviousBlkRefBoundary

        Else
            PtopW = oPortBlockRef.GeometryExtentsBestFit().MaxPoint
            Pbottom = oPortBlockRef.GeometryExtentsBestFit().MinPoint
            oBoundary = CreateBoundary(oPortBlockRef.GeometryExtentsBestFit())
        End If

        ' Positioning the Symbol with reference to the Start Point
        Dim PMiddle_W As New Point3d(Pbottom.X + ((PtopW.X - Pbottom.X) / 2), Pbottom.Y + ((PtopW.Y - Pbottom.Y) / 2), 0)
        Dim QuarterHeight = (PtopW.Y - Pbottom.Y) / 4
        Dim QuarterWidth = (PtopW.X - Pbottom.X) / 4

        Dim TorB As New List(Of Line)
        Dim RorL As New List(Of Line)

        For index As Integer = 0 To 3

            If Abs(acLineObjInters(index).StartPoint.Y - acLineObjInters(index).EndPoint.Y) <= 0.1 Then
                TorB.Add(acLineObjInters(index))
            ElseIf Abs(acLineObjInters(index).StartPoint.X - acLineObjInters(index).EndPoint.X) <= 0.1 Then
                RorL.Add(acLineObjInters(index))
            End If
        Next index

        acIntersecColl = New Point3dCollection
        Dim LineDic As New Dictionary(Of String, Line)

        'On TorB find the line with higher Y  call it TopLine other is called BottomLine 

        If TorB(0).StartPoint.Y > TorB(1).EndPoint.Y Then 'if True then TorB(0) is Top 
            LineDic.Add("TOP", TorB(0))
            LineDic.Add("BOTTOM", TorB(1))
        Else
            LineDic.Add("TOP", TorB(1))
            LineDic.Add("BOTTOM", TorB(0))
        End If

        ' This only ever sets the flag to True, so the caller's initial value stands otherwise.
        ' True means the top edge runs right to left.
        If LineDic("TOP").StartPoint.X > LineDic("TOP").EndPoint.X Then
            EnvelopeAntiClock = True
        End If
        'On RorL find the line with higher X  call it RightLine other is called LeftLine 

        If RorL(0).StartPoint.X > RorL(1).EndPoint.X Then 'if True then RorL(0) is right
            LineDic.Add("RIGHT", RorL(0))
            LineDic.Add("LEFT", RorL(1))
        Else
            LineDic.Add("RIGHT", RorL(1))
            LineDic.Add("LEFT", RorL(0))
        End If



        For Each item As KeyValuePair(Of String, Line) In LineDic

            ' The last hit point is checked below, which is the second when there are two and
            ' the only one when an edge touches the boundary once. Every earlier side returned no
            ' points, so the collection is still empty here.
            item.Value.IntersectWith(oBoundary, Intersect.OnBothOperands, acIntersecColl, pInt1, pInt2)

            If acIntersecColl.Count > 0 Then

                If item.Key = "TOP" Then
                    oPosion = 0
                    ' Example: port extents (0,0)-(8,4) give a middle of (4,2), a quarter height
                    ' of 1 and a quarter width of 2. So on TOP or BOTTOM the second hit point
                    ' counts as middle aligned when its Y is between 1 and 3.
                    If PMiddle_W.Y + QuarterHeight > acIntersecColl(acIntersecColl.Count - 1).Y And acIntersecColl(acIntersecColl.Count - 1).Y > PMiddle_W.Y - QuarterHeight Then
                        MiddleAlligned = True

                    Else
                        MiddleAlligned = False
                    End If
                    oPosionLine = item.Value
                    Return True
                ElseIf item.Key = "BOTTOM" Then
                    oPosion = 1
                    If PMiddle_W.Y + QuarterHeight > acIntersecColl(acIntersecColl.Count - 1).Y And acIntersecColl(acIntersecColl.Count - 1).Y > PMiddle_W.Y - QuarterHeight Then
                        MiddleAlligned = True

                    Else
                        MiddleAlligned = False
                    End If
                    oPosionLine = item.Value
                    Return True
                ElseIf item.Key = "LEFT" Then
                    oPosion = 2
                    If PMiddle_W.X + QuarterWidth > acIntersecColl(acIntersecColl.Count - 1).X And acIntersecColl(acIntersecColl.Count - 1).X > PMiddle_W.X - QuarterWidth Then
                        MiddleAlligned = True

                    Else
                        MiddleAlligned = False
                    End If
                    oPosionLine = item.Value
                    Return True
                ElseIf item.Key = "RIGHT" Then
                    oPosion = 4
                    If PMiddle_W.X + QuarterWidth > acIntersecColl(acIntersecColl.Count - 1).X And acIntersecColl(acIntersecColl.Count - 1).X > PMiddle_W.X - QuarterWidth Then
                        MiddleAlligned = True

                    Else
                        MiddleAlligned = False
                    End If
                    oPosionLine = item.Value
                    Return True
                End If
            End If

        Next
        Return False
    End Function


    ' Deleting all the Connections referring the Erased Symbol
    ' ********************************************************
    Public Shared Sub DeleteConnectionsToSymbols(acDocument As Document, acTrans As Transaction, SymbolsID As ObjectIdCollection)

        ' Errors are swallowed. The caller owns the transaction and decides whether the erasures
        ' are committed.
        Try

            ' Getting Connection class object from PerDocumentConnection Dictionary based on Current Document
            Dim curComp As Connections = PerDocConnections(acDocument)

            ' Look through all connections and delete from the drawing the ones that are connected to one of the given symbols
            For Each ConnSym As Connection In curComp.GetConnectionsCollection.Values
                ' Lines already erased are skipped. Exit For makes sure a line is erased only
                ' once, even when both of its ends are on given symbols.
                If ConnSym.ObjectId.IsErased = False Then
                    For Each SymbolID As ObjectId In SymbolsID
                        If ConnSym.EndConnectedToSymbolID.Equals(SymbolID) Or ConnSym.StartConnectedToSymbolID.Equals(SymbolID) Then
                            Dim oCL As Polyline = acTrans.GetObject(ConnSym.ObjectId, OpenMode.ForWrite)
                            oCL.Erase()

                            oCL.DowngradeOpen()
                            oCL.Dispose()
                            Exit For
                        End If
                    Next SymbolID
                End If
            Next

        Catch ex As System.Exception

        End Try


    End Sub

    Public Shared Function GetAllConnectionInfoForList(acDocument As Document) As Dictionary(Of ObjectId, Collection)
        Dim connectionColl As New Collection
        Dim connectionDIC As New Dictionary(Of ObjectId, Collection)

        Dim DocConnections = PerDocConnections(acDocument)
        Dim TmpSymProp As New SymbolProperty(acDocument)
        Using acTrans As Transaction = acDocument.TransactionManager.StartTransaction()

            ' The document is locked because the list may be built outside a command. On a failure
            ' the rows gathered so far are still returned.
            Using acLockDoc As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
                Try
                    For Each cc As Connection In DocConnections.GetConnectionsCollection.Values
                        ' Read the symbolID string from the Connection
                        connectionColl = New Collection
                        ' "To" comes from the end not flagged as start, and "From" from the start
                        ' end. Callers read the entries by these keys.
                        connectionColl.Add(GetConnectedSymbolInfo(cc, False, TmpSymProp, acTrans), "To")
                        connectionColl.Add(GetConnectedSymbolInfo(cc, True, TmpSymProp, acTrans), "From")
                        connectionColl.Add(cc.ConnectionType, "Type")
                        connectionColl.Add(GetConnectionItemID(acTrans, cc.ObjectId), "ItemID")

                        connectionDIC.Add(cc.ObjectId, connectionColl)
                    Next
                    acTrans.Commit()
                Catch ex As System.Exception
                    acTrans.Abort()
                End Try
            End Using
        End Using
        Return connectionDIC
    End Function


    ' Update the Symbol Data into Collection
    ' **************************************
    Public Shared Sub UpdateSymbolInfo(blkref As BlockReference, acDocument As Document)
        Dim coms As Connections = PerDocConnections(acDocument)
        coms.UpdateSymbolData(blkref)
    End Sub

    ' Update the Connection Data into Collection
    ' ******************************************
    Public Shared Sub UpdateConnectionInfo(oLine As Polyline, acDocument As Document)
        AddConnection(acDocument, oLine.ObjectId, oLine.StartPoint, oLine.EndPoint)
        Dim coms As Connections = PerDocConnections(acDocument)

        Dim ptcol As New Point3dCollection
        coms.GetConnectionInfo(oLine, ptcol)

    End Sub

    Public Shared Function GetConnectionJumpingReference(acDocument As Document, acTrans As Transaction, ConnJumpRef As Polyline) As ObjectId
        Dim ConnId As ObjectId = ConnJumpRef.ObjectId
        Try
            Dim SymbolOIC As New ObjectIdCollection
            Dim conn As Connection = GetConnection(acDocument, ConnId)
            ' The end symbol is checked before the start symbol. The first one with
            ' JumpingReference xdata is returned.
            If conn.isEndContsToSymbol Then SymbolOIC.Add(conn.EndConnectedToSymbolID)
            If conn.isStartContsToSymbol Then SymbolOIC.Add(conn.StartConnectedToSymbolID)
            For Each obj In SymbolOIC
                Dim sys As ObjectId = obj
                ' Null or erased symbol ids are skipped before opening, because GetObject would
                ' fail on them.
                If Not sys.IsNull AndAlso Not sys.IsErased Then
                    Dim sysObj As BlockReference = acTrans.GetObject(sys, OpenMode.ForRead)
                    Dim JumpRefXData As ResultBuffer = sysObj.GetXDataForApplication("JumpingReference")

                    If JumpRefXData IsNot Nothing Then
                        Return sys
                    End If
                End If
            Next
        Catch ex As System.Exception
            ' Failures are shown to the user, and ObjectId.Null is returned.
            MsgBox(ex.Message.ToString())
        End Try

        Return ObjectId.Null
    End Function

End Class
