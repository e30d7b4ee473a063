' Finds connection points on drawing symbols, reads port names stored as xdata on attributes, and
' works on polyline connections. getSymbolPortPoints walks the entities inside a block reference's
' definition. It collects the positions of nested port blocks and goes one level further, through
' getSubEntitySymbolPortPoints, for nested valid symbols. Each point is mapped through the block
' transforms. SmartCon uses IsSelfCrossing, IsPointOnLine and ReturnRoundPoint to collapse a
' polyline's self-crossing loop into one vertex. CheckForOverlappingConnections tests a polyline
' against the others in a collection for coincident or overlapping horizontal and vertical
' segments.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports HyDrawCAD2024_Utility.Settings
Imports HyDrawCAD_InsertSymbol.SymbolProperty
Imports Autodesk.AutoCAD
Imports HyDrawCAD_InsertSymbol

Partial Public Module PublicFunctions

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Function for Retrieving the Xrecord Data in line Display Property
    ''' </summary>
    ''' <returns>Result Buffer</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetXRecordDataDisplayProperty(ByVal Trans As Transaction, ByVal oEntity As Entity) As ResultBuffer
        Try
            ' Returns Nothing in three cases: the entity has no extension dictionary, the
            ' dictionary has no strDispProp entry (GetAt throws and the inner Catch returns
            ' Nothing), or any other step fails.
            If oEntity.ExtensionDictionary.IsNull = True Then Return Nothing
            Dim edictionary1 As DBDictionary
            edictionary1 = Trans.GetObject(oEntity.ExtensionDictionary, OpenMode.ForRead)
            Try
                Dim oObjectID As ObjectId
                oObjectID = edictionary1.GetAt(strDispProp)
                Dim oResultBuffer As ResultBuffer
                Dim oxrecord As Xrecord
                oxrecord = Trans.GetObject(oObjectID, OpenMode.ForRead)
                oResultBuffer = oxrecord.Data
                Return oResultBuffer

            Catch ex As Exception
                Return Nothing
            End Try
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Points come from the direct children of blkRef's block definition only. Positions there are
    ''' in definition space, so each is mapped through blkRef.BlockTransform. Worked example: a port
    ''' at (1,0,0) in the definition, with blkRef inserted at (10,5,0), scale 2 and no rotation,
    ''' gives (12,5,0).
    ''' </summary>
    Public Function getSymbolPortPoints(ByVal acTrans As Transaction, ByVal blkRef As BlockReference, oSysmbol As SymbolProperty) As Point3dCollection
        Dim oePointColl As New Point3dCollection

        Dim blkrec As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)

        Dim btrEnum As BlockTableRecordEnumerator = blkrec.GetEnumerator()

        Dim blkRefName As String = ""

        Do While btrEnum.MoveNext()
            Dim ent As DBObject = acTrans.GetObject(btrEnum.Current, OpenMode.ForRead)

            If TypeOf (ent) Is BlockReference Then
                Dim bref As BlockReference = ent


                ' A dynamic block reference may point at an anonymous copy, so its name is read
                ' from DynamicBlockTableRecord to get the base definition's name.
                If bref.IsDynamicBlock = True Then
                    Dim rb2 As BlockTableRecord = acTrans.GetObject(bref.DynamicBlockTableRecord, OpenMode.ForRead)
                    blkRefName = rb2.Name

                Else
                    blkRefName = bref.Name

                End If

                ' For a nested valid symbol, getSubEntitySymbolPortPoints has already applied the
                ' nested reference's transform. Applying blkRef's transform here chains both
                ' levels into blkRef's coordinate space.
                If oSysmbol.IsValidSymbol(bref) Then
                    Dim oPointColl As Point3dCollection = getSubEntitySymbolPortPoints(acTrans, bref)
                    For Each oPoint As Point3d In oPointColl
                        Dim adjpt As Point3d = oPoint.TransformBy(blkRef.BlockTransform)
                        oePointColl.Add(adjpt)

                    Next
                Else
                    'Port Symbol Case
                    If String.Equals(blkRefName.ToUpperInvariant, SymbolPortBlockName) Then
                        ' The name is upper-cased before comparing, so SymbolPortBlockName has to
                        ' hold the upper-case form for any port to match.
                        Dim adjpt As Point3d = bref.Position.TransformBy(blkRef.BlockTransform)
                        oePointColl.Add(adjpt)

                        'calculate the port width
                        Dim oExt As Extents3d = bref.GeometryExtentsBestFit
                        Dim Scale As Double = Math.Abs(blkRef.ScaleFactors.Coordinate(0))
                        Dim oWidth As Double = (oExt.MaxPoint.X - oExt.MinPoint.X) * blkRef.ScaleFactors.Coordinate(0)

                    End If

                End If
            End If
            ent.Dispose()
        Loop

        Return oePointColl
    End Function

    ''' <summary>
    ''' Collects port positions one level down only: nested symbols inside this block are not
    ''' searched. Each position is mapped through blkRef.BlockTransform. When the caller passes a
    ''' nested reference, the points are therefore in the enclosing block's definition space.
    ''' </summary>
    Public Function getSubEntitySymbolPortPoints(ByVal acTrans As Transaction, ByVal blkRef As BlockReference) As Point3dCollection
        Dim BlockName As String = ""
        Dim oePointColl As New Point3dCollection
        Dim blkrec As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)

        Dim btrEnum As BlockTableRecordEnumerator = blkrec.GetEnumerator()
        Do While btrEnum.MoveNext()
            Dim ent As DBObject = acTrans.GetObject(btrEnum.Current, OpenMode.ForRead)

            If TypeOf (ent) Is BlockReference Then
                Dim bref As BlockReference = ent

                If bref.IsDynamicBlock = True Then
                    Dim rb2 As BlockTableRecord = acTrans.GetObject(bref.DynamicBlockTableRecord, OpenMode.ForRead)
                    BlockName = rb2.Name

                Else
                    BlockName = bref.Name

                End If

                ' BlockName is set again for every nested BlockReference, so a value from an
                ' earlier iteration never carries over into this test.
                If String.Equals(BlockName.ToUpperInvariant, SymbolPortBlockName) Then
                    Dim adjpt As Point3d = bref.Position.TransformBy(blkRef.BlockTransform)
                    oePointColl.Add(adjpt)

                    'calculate the port width
                    Dim oExt As Extents3d = bref.GeometryExtentsBestFit
                    Dim Scale As Double = Math.Abs(blkRef.ScaleFactors.Coordinate(0))
                    Dim oWidth As Double = (oExt.MaxPoint.X - oExt.MinPoint.X) * blkRef.ScaleFactors.Coordinate(0)

                End If
            End If
            ent.Dispose()
        Loop

        Return oePointColl
    End Function
    ''' <summary>
    ''' Returns the display mode from the xdata, or 0 when there is none. Both ByRef strings are
    ''' outputs, and othername is also read as an input by the mode test.
    ''' </summary>
    Public Function GetPortNameOfShapeBack(oTrans As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal oattref As AttributeReference, ByRef oPortName As String, ByRef othername As String) As Double
        Dim oCodePortName As String = ""
        Dim oVisblePortName As String = ""
        Dim oPortDispMod As Double
        Try
            ' The xdata buffer starts with the registered application name at index 0, so indices
            ' 1, 2 and 3 are taken as visible name, code name and mode. Worked example: a buffer
            ' with only three entries sets both names, then index 3 throws, the mode stays 0, and
            ' the names already read are kept.
            Dim oresbuf As ResultBuffer = oattref.GetXDataForApplication("DualPortName")
            If Not oresbuf Is Nothing Then
                'Testing
                oVisblePortName = oresbuf(1).value
                oCodePortName = oresbuf(2).value
                oPortDispMod = oresbuf(3).value
                If oPortDispMod = 2 Then oPortName = oVisblePortName & "(" & othername & ")" Else If oPortDispMod = 0 Then oPortName = oVisblePortName.ToUpperInvariant() Else If oPortDispMod = 1 Then oPortName = othername.ToUpperInvariant()

            End If
        Catch ex As Exception

        End Try

        ' Whatever was set above, both outputs end up as the visible and code names from the
        ' xdata, or the attribute text when those are empty. If the xdata read throws, both
        ' take the attribute text and 0 is returned.
        oPortName = oVisblePortName
        othername = oCodePortName
        If oPortName = Nothing Then oPortName = oattref.TextString
        If othername = Nothing Then othername = oattref.TextString

        Return oPortDispMod

    End Function

    ''' <summary>
    ''' Reads the same "DualPortName" xdata by type rather than position. It returns the display
    ''' mode, or 0 if there is no real value or the read fails.
    ''' </summary>
    Public Function GetVisiblePortName(oTrans As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal oattref As AttributeReference, ByRef oPortName As String, ByRef oPortInternalName As String) As Double
        Dim oPortDispMod As Double = 0
        Try
            Dim oresbuf As ResultBuffer = oattref.GetXDataForApplication("DualPortName")
            Dim oVisblePortName As String
            Dim oCodePortName As String
            If Not oresbuf Is Nothing Then

                Dim i As Integer = 0
                ' The application-name entry has a different DXF code, so it is skipped. The first
                ' ASCII string is the code name, and each later string overwrites the visible
                ' name, so the last one wins. The last real value becomes the mode.
                For Each item As TypedValue In oresbuf
                    If item.TypeCode = DxfCode.ExtendedDataAsciiString Then
                        If i = 0 Then
                            oCodePortName = item.Value
                        Else
                            oVisblePortName = item.Value
                        End If
                        i += 1
                    End If
                    If item.TypeCode = DxfCode.ExtendedDataReal Then
                        oPortDispMod = item.Value
                    End If
                Next

                ' Worked example: strings "P1" then "Inlet" with mode 2 give "P1(Inlet)". Mode 0
                ' gives "P1" and mode 1 gives "Inlet". Any other mode leaves oPortName as the
                ' caller passed it.
                If oPortDispMod = 2 Then oPortName = oCodePortName & "(" & oVisblePortName & ")" Else If oPortDispMod = 0 Then oPortName = oCodePortName Else If oPortDispMod = 1 Then oPortName = oVisblePortName

                oPortInternalName = oCodePortName
            Else
                ' With no xdata, both the shown name and the internal name fall back to the
                ' attribute text. If an exception is caught instead, both outputs keep whatever
                ' the caller passed in.
                oPortName = oattref.TextString
                oPortInternalName = oattref.TextString
            End If

        Catch ex As Exception
        End Try
        Return oPortDispMod
    End Function

    ''' <summary>
    ''' Behaves like GetPortNameOfShapeBack. It returns the mode from xdata index 3, or 0 when the
    ''' xdata is missing or unreadable.
    ''' </summary>
    Public Function GetPortNameOfShape(ByVal oTrans As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal oattref As AttributeReference, ByRef oPortName As String, ByRef othername As String) As Double
        Dim oCodePortName As String
        Dim oVisblePortName As String
        Dim oPortDispMod As Double
        Try
            Dim oresbuf As ResultBuffer = oattref.GetXDataForApplication("DualPortName")
            If Not oresbuf Is Nothing Then
                'Testing

                oVisblePortName = oresbuf(1).value
                oCodePortName = oresbuf(2).value
                oPortDispMod = oresbuf(3).value


                If oPortDispMod = 2 Then oPortName = oVisblePortName & "(" & othername & ")" Else If oPortDispMod = 0 Then oPortName = oVisblePortName.ToUpperInvariant() Else If oPortDispMod = 1 Then oPortName = othername.ToUpperInvariant()

            End If
        Catch ex As Exception

        End Try

        ' The names taken from xdata indices 1 and 2 replace any result of the mode test above.
        ' Each output falls back to the attribute text only when its xdata entry was absent.
        oPortName = oVisblePortName
        othername = oCodePortName
        If oPortName = Nothing Then oPortName = oattref.TextString
        If othername = Nothing Then othername = oattref.TextString

        Return oPortDispMod

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Sub for drawing the smart polyline connection
    ''' </summary>
    ''' <param name="acPLine">Smart Polyline</param>
    ''' -----------------------------------------------------------------------------
    Public Sub SmartCon(ByVal acPLine As Polyline)

        Dim oIntsectPntColl As New Point3dCollection

        ' Passing the same polyline twice makes IsSelfCrossing compare each segment with every
        ' segment of the same polyline, so the points found are self-crossings.
        IsSelfCrossing(acPLine, acPLine, oIntsectPntColl)

        Dim ointercolloriginal As New Point3dCollection
        ' Only the first distinct crossing point is resolved per call. A polyline with several
        ' loops keeps the rest.
        If oIntsectPntColl.Count > 0 Then 'For Intersecting Polylines

            For Each PT As Point3d In oIntsectPntColl
                If Not ointercolloriginal.Contains(PT) Then ointercolloriginal.Add(PT)

            Next

            Dim FirstVertex As Integer = -1
            Dim SecondVertex As Integer = -1

            Dim nosofvertices As Integer = acPLine.NumberOfVertices

            'we iterate the between vertex to determine the between the vertices
            For i As Integer = 0 To nosofvertices - 2
                ' A temporary Line entity is built only to carry the segment endpoints into
                ' IsPointOnLine, and it is disposed at once.
                Dim oLine As New Autodesk.AutoCAD.DatabaseServices.Line(acPLine.GetPoint3dAt(i), acPLine.GetPoint3dAt(i + 1))
                Dim bval As Boolean = IsPointOnLine(oLine, ointercolloriginal(0))
                oLine.Dispose()
                If bval = True Then
                    ' The first segment holding the point fixes FirstVertex as the vertex after
                    ' it. Every later segment holding it sets SecondVertex to its own start
                    ' vertex, so the last such segment wins.
                    If FirstVertex = -1 Then
                        FirstVertex = i + 1
                    Else
                        SecondVertex = i
                    End If
                End If
            Next

            'We remove the vertices from below and add the point for that vertex
            ' Worked example: vertices 0 to 6, with the crossing on segments 1–2 and 4–5, give
            ' FirstVertex 2 and SecondVertex 4. Vertices 4, 3 and 2 are removed from the top down so
            ' the lower indices stay valid, and the crossing point goes in at 2, leaving 0, 1, X, 5,
            ' 6. If only one segment holds the point, SecondVertex stays -1, this loop does nothing
            ' and the point is simply inserted.
            For vrtxIdx As Integer = SecondVertex To FirstVertex Step -1
                acPLine.RemoveVertexAt(vrtxIdx)
            Next

            ' The crossing vertex is added with zero bulge and zero widths, so the segments beside
            ' it come out straight and unwidened.
            acPLine.AddVertexAt(FirstVertex, New Autodesk.AutoCAD.Geometry.Point2d(ointercolloriginal(0).X, ointercolloriginal(0).Y), 0, 0, 0)

        End If

    End Sub
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Sub for checking for Polyline crossing or intersecting
    ''' </summary>
    ''' <param name="oPolyLine1">Polyline 1</param>
    ''' <param name="oPolyLine2">Polyline 2</param>
    ''' <param name="oPointColl">Point Collection variable to store the intersection points</param>
    ''' -----------------------------------------------------------------------------
    Public Sub IsSelfCrossing(ByVal oPolyLine1 As Polyline, ByVal oPolyLine2 As Polyline, ByRef oPointColl As Point3dCollection)
        Dim Pt1 As Point3d
        Dim Pt2 As Point3d

        Dim Pt3 As Point3d
        Dim Pt4 As Point3d


        ' Results accumulate in the caller's collection, which is never cleared here. Points found
        ' in earlier calls are kept and are subject to the removals below.
        For I As Integer = 0 To oPolyLine1.NumberOfVertices - 2


            Pt1 = oPolyLine1.GetPoint3dAt(I)
            Pt2 = oPolyLine1.GetPoint3dAt(I + 1)
            Dim seg1 As New Autodesk.AutoCAD.Geometry.LineSegment3d(Pt1, Pt2)

            ' Segments whose length rounds to 0 are skipped. Worked example: 0.4 rounds to 0 and
            ' is skipped, 0.6 rounds to 1 and is kept. Math.Round rounds halves to even, so 0.5 is
            ' also skipped.
            If Math.Round(seg1.Length) > 0 Then
                For J As Integer = 0 To oPolyLine2.NumberOfVertices - 2
                    Pt3 = oPolyLine2.GetPoint3dAt(J)
                    Pt4 = oPolyLine2.GetPoint3dAt(J + 1)

                    Dim seg2 As New Autodesk.AutoCAD.Geometry.LineSegment3d(Pt3, Pt4)
                    If Math.Round(seg2.Length) > 0 Then
                        IntersectWith_seg1(Pt1, Pt2, Pt3, Pt4, oPointColl)
                    End If

                    ' Removes every collected point that rounds to an endpoint of either current
                    ' segment, not just points from this pair. Neighbouring segments meeting at a
                    ' shared vertex therefore don't count as a crossing.
                    For k As Integer = oPointColl.Count - 1 To 0 Step -1
                        Dim Pt As Point3d = oPointColl(k)
                        Dim newRound As Point3d = ReturnRoundPoint(Pt)
                        If newRound = ReturnRoundPoint(Pt1) Or newRound = ReturnRoundPoint(Pt2) Or newRound = ReturnRoundPoint(Pt3) Or newRound = ReturnRoundPoint(Pt4) Then
                            oPointColl.RemoveAt(k)
                        End If
                    Next

                Next

            End If

        Next

        For k As Integer = oPointColl.Count - 1 To 0 Step -1
            Dim pt As Point3d = oPointColl(k)
            ' Because the test uses And, a point is removed only when the start and end points
            ' round to the same location and the point matches both.
            If ReturnRoundPoint(pt) = ReturnRoundPoint(oPolyLine1.StartPoint) And ReturnRoundPoint(pt) = ReturnRoundPoint(oPolyLine1.EndPoint) Then
                oPointColl.RemoveAt(k)

            End If

        Next


    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Function to check for point on line
    ''' </summary>
    ''' <param name="pl">Line</param>
    ''' <param name="pt">Point</param>
    ''' <returns>Boolean</returns>
    ''' -----------------------------------------------------------------------------
    Public Function IsPointOnLine(ByVal pl As Line, ByVal pt As Point3d) As Boolean
        Dim retVal As Boolean = False

        ' IsOn uses the library's global tolerance, so a point a tiny distance off the segment
        ' still counts as on it.
        Dim curv = New Autodesk.AutoCAD.Geometry.LineSegment3d(pl.StartPoint, pl.EndPoint)
        If curv IsNot Nothing Then
            retVal = curv.IsOn(pt)
        End If
        Return retVal

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Function for Resurns the point by rounding the value
    ''' </summary>
    ''' <returns>Point3d</returns>
    ''' -----------------------------------------------------------------------------
    Private Function ReturnRoundPoint(ByVal oPoint As Point3d) As Point3d
        ' Keeps X and Y to four decimals and sets Z to 0. Equality tests on the results are
        ' therefore 2D and ignore elevation.
        Dim oX As Double = Math.Round(oPoint.X, 4)
        Dim oY As Double = Math.Round(oPoint.Y, 4)
        Dim newRound As New Point3d(oX, oY, 0)
        Return newRound
    End Function

    ''' <summary>
    ''' Removes acPline's id from objidColl before checking, so the caller's collection is changed.
    ''' The id is added back only when an identical segment is found.
    ''' </summary>
    Public Function CheckForOverlappingConnections(ByVal acPline As Polyline, ByVal objidColl As ObjectIdCollection, ByVal oTrans As Autodesk.AutoCAD.DatabaseServices.Transaction, ObjSettingsutility As HyDrawCAD2024_Utility.Settings) As Boolean
        Dim xAxis As Vector3d = New Vector3d(1.0, 0.0, 0.0)
        Dim yAxis As Vector3d = New Vector3d(0.0, 1.0, 0.0)
        Dim defaultCheckDistance As Double = 0.5
        ' When no settings are passed in, they are loaded for acDocument through
        ' CUtility.ReadData.
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        If ObjSettingsutility.DrawingUnit = HyDrawCAD2024_Utility.Settings.EnumUnitType.SystemInternational Then
            defaultCheckDistance = 0.02
        End If

        'First we remove ourselves from the collection
        objidColl.Remove(acPline.ObjectId)

        If objidColl.Count > 0 Then
            For Each objid As ObjectId In objidColl
                'First we check that whether the polyline which the current one (acPline) should be connected too or not i.e based on the UID
                If Not acPline.ObjectId.IsNull Then
                    ' Handles are compared as decimal strings, which skips any entry that refers
                    ' to acPline itself.
                    If acPline.ObjectId.Handle.Value.ToString <> objid.Handle.Value.ToString Then

                        'if the polyline is to be connected then, we check if the current line can connect or not, based of the line overlap
                        Dim destPline As Polyline = oTrans.GetObject(objid, OpenMode.ForRead)
                        ' CanLineIntersectWith with 0.05 acts as a prefilter, so segment pairs are
                        ' compared only for polylines that pass it.
                        If CanLineIntersectWith(acPline, destPline, 0.05) Then
                            For vrtxIndex As Integer = 0 To acPline.NumberOfVertices - 2
                                Dim Startpt As Point3d = acPline.GetPoint3dAt(vrtxIndex)
                                Dim EndPt As Point3d = acPline.GetPoint3dAt(vrtxIndex + 1)

                                ' The direction vectors are taken from the unrounded points, so
                                ' the parallel tests use the original geometry. The coordinate
                                ' checks below use rounded values.
                                Dim vecLine1 As Vector3d = Startpt.GetVectorTo(EndPt)
                                For vrtxIndex2 As Integer = 0 To destPline.NumberOfVertices - 2
                                    Dim Startpt2 As Point3d = destPline.GetPoint3dAt(vrtxIndex2)
                                    Dim EndPt2 As Point3d = destPline.GetPoint3dAt(vrtxIndex2 + 1)

                                    Dim vecLine2 As Vector3d = Startpt2.GetVectorTo(EndPt2)

                                    Startpt = ReturnRoundPoint(Startpt)
                                    EndPt = ReturnRoundPoint(EndPt)
                                    Startpt2 = ReturnRoundPoint(Startpt2)
                                    EndPt2 = ReturnRoundPoint(EndPt2)
                                    ' Counts as a match only when both segments run the same way.
                                    ' A reversed but identical segment fails this test and is left
                                    ' to the parallel checks below.
                                    If Startpt = Startpt2 And EndPt = EndPt2 Then
                                        objidColl.Add(acPline.ObjectId)
                                        Return True
                                    End If
                                    ' Two horizontal segments within 0.2 of each other in Y count
                                    ' as overlapping when their X ranges overlap. Vertical segments
                                    ' are tested the same way in X.
                                    If vecLine1.IsParallelTo(xAxis) = True And vecLine2.IsParallelTo(xAxis) = True Then
                                        If Math.Abs(Startpt2.Y - EndPt2.Y) <= 0.2 And Math.Abs(Startpt.Y - EndPt.Y) <= 0.2 Then
                                            If Math.Abs(Startpt2.Y - Startpt.Y) <= 0.2 And RangesOverlap(Startpt.X, EndPt.X, Startpt2.X, EndPt2.X) Then
                                                Return True
                                            End If
                                        End If
                                    Else
                                        If vecLine1.IsParallelTo(yAxis) = True And vecLine2.IsParallelTo(yAxis) = True Then
                                            If Math.Abs(Startpt2.X - EndPt2.X) <= 0.2 And Math.Abs(Startpt.X - EndPt.X) <= 0.2 Then
                                                If Math.Abs(Startpt2.X - Startpt.X) <= 0.2 And RangesOverlap(Startpt.Y, EndPt.Y, Startpt2.Y, EndPt2.Y) Then
                                                    Return True
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            Next
        End If
        ' Nothing converts to False for a Boolean return, so False means no overlap was found.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns True when either oStPt or oEndPt lies strictly between StPt and EndPt, with the
    ''' bounds in either order. Worked example: 3 lies between 1 and 5, so the result is True. A
    ''' value equal to a bound does not count, and a non-match returns Nothing, which is False.
    ''' </summary>
    Private Function CheckIfPointLiesOnLinesOverlappingNew(ByVal oStPt As Double, ByVal oEndPt As Double, ByVal StPt As Double, ByVal EndPt As Double) As Boolean
        'for start point, we check that the point lies between start and end X
        If (oStPt > StPt And oStPt < EndPt) Then
            Return True
        Else
            If (oStPt < StPt) And (oStPt > EndPt) Then
                Return True
            End If
        End If

        If (oEndPt > StPt And oEndPt < EndPt) Then
            Return True
        Else
            If (oEndPt < StPt) And (oEndPt > EndPt) Then
                Return True
            End If
        End If

        Return Nothing
    End Function

    Private Function RangesOverlap(ByVal a1 As Double, ByVal a2 As Double, ByVal b1 As Double, ByVal b2 As Double) As Boolean
        ' Overlap is strict, so ranges that only touch don't count. Worked example: [0,5] and
        ' [5,8] give 5 < 5, which is False. [0,5] and [3,8] give 3 < 5, which is True. Endpoint
        ' order within each pair does not matter.
        Return Math.Max(Math.Min(a1, a2), Math.Min(b1, b2)) < Math.Min(Math.Max(a1, a2), Math.Max(b1, b2))
    End Function
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
End Module
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
