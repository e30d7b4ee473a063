' Geometry and input helpers for CreateConnection. They work out axis-aligned routing directions
' from points, symbol extents or the shared FirstPoint/SecondPoint fields, and test crossings
' using temporary Line and Polyline entities. They also read a symbol handle out of xdata XML and
' wrap interactive picking in saved and restored system variables plus a PointMonitor handler.
' Every direction helper returns XVector, YVector or one of their negations, and any direction not
' parallel to X is treated as vertical. StopMonitoring restores the values that StartMonitoring
' saved, so the two must be called as a pair and in that order.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports ACAD = Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports System.Data.SqlClient

Partial Public Class CreateConnection
    ' This function returns a vector which is perpendicular to Direction vector
    ' such that a vector drawn normal to Direction and moving away from the Symbol
    Private Function GetDirectiontoMoveAwayFromSymbol(ByVal Box As Extents3d, ByVal Direction As Vector3d, ByVal Base As Point3d) As Vector3d
        ' The result heads toward the nearer box edge on the perpendicular axis. For example, with
        ' box Y from 0 to 10 and Base.Y = 8, the upper gap is 2 and the lower gap is 8, so +Y is
        ' returned. Equal gaps fall through to -Y.
        If Direction.IsParallelTo(XVector) Then
            Dim dUpperDiff As Double = Math.Abs(Box.MaxPoint.Y - Base.Y)
            Dim dDownDiff As Double = Math.Abs(Base.Y - Box.MinPoint.Y)
            If dUpperDiff < dDownDiff Then
                Return YVector
            End If
            Return YVector.Negate()
        Else
            ' Any Direction not parallel to X lands here and is handled as vertical, so the left
            ' and right gaps are compared instead.
            Dim drightDiff As Double = Math.Abs(Box.MaxPoint.X - Base.X)
            Dim dleftDiff As Double = Math.Abs(Base.X - Box.MinPoint.X)
            If drightDiff < dleftDiff Then
                Return XVector
            End If
            Return XVector.Negate()
        End If
    End Function
    ' This function returns a vector which is perpendicular to Direction vector
    ' such that a vector drawn normal to Direction and in the direction of ToPoint from FromPoint
    Private Function GetPerpendicularDirection(ByVal Direction As Vector3d, ByVal FromPoint As Point3d, ByVal ToPoint As Point3d) As Vector3d
        ' Only the sign of the coordinate difference matters. When the two points share that
        ' coordinate, the negative axis is returned.
        If Direction.IsParallelTo(XVector) Then
            If FromPoint.Y < ToPoint.Y Then
                Return YVector
            End If
            Return YVector.Negate()
        Else
            If FromPoint.X < ToPoint.X Then
                Return XVector
            End If
            Return XVector.Negate()
        End If
    End Function
    '  Function to check whether a line (Constructed by two points) intersects the Box
    Private Function LineIntersectsBox(ByVal Box As Extents3d, ByVal P1 As Point3d, ByVal P2 As Point3d) As Boolean
        ' A zero-size box is reported as not intersected, so no polyline is built.
        If Box.MaxPoint.IsEqualTo(Box.MinPoint) Then Return False
        Dim BoxPoly As New Autodesk.AutoCAD.DatabaseServices.Polyline
        BoxPoly.SetDatabaseDefaults()
        BoxPoly.AddVertexAt(0, New Point2d(Box.MinPoint.X, Box.MinPoint.Y), 0, 0, 0)
        BoxPoly.AddVertexAt(1, New Point2d(Box.MaxPoint.X, Box.MinPoint.Y), 0, 0, 0)
        ' Inserting at index 1 pushes earlier vertices along, so the final order is min,
        ' (minX,maxY), max, (maxX,minY). This still traces the rectangle, only in the opposite
        ' winding.
        BoxPoly.AddVertexAt(1, New Point2d(Box.MaxPoint.X, Box.MaxPoint.Y), 0, 0, 0)
        BoxPoly.AddVertexAt(1, New Point2d(Box.MinPoint.X, Box.MaxPoint.Y), 0, 0, 0)
        BoxPoly.Closed = True
        Dim LineA As New Autodesk.AutoCAD.DatabaseServices.Line(P1, P2)
        ' Only the four edges are tested. A segment lying wholly inside the box touches no edge
        ' and gives False.
        Dim check As Boolean = CheckIntersection(LineA, BoxPoly)
        ' Both entities are created in memory only and never added to a database, so they are
        ' disposed here.
        LineA.Dispose()
        BoxPoly.Dispose()
        Return check
    End Function
    ' This function returns vector from Point2 to Point1
    ' based on what vector is Point1 to Point2
    Private Function GetP2ToP1Vector(ByVal PointDirection As Vector3d) As Vector3d
        ' Depends on the FirstPoint and SecondPoint fields already being set. Equal coordinates
        ' count as SecondPoint lying on the positive side, so P2-to-P1 becomes the negative axis.
        If PointDirection.IsParallelTo(XVector) Then
            If FirstPoint.X <= SecondPoint.X Then
                Return XVector.Negate()
            Else
                Return XVector
            End If
        Else
            If FirstPoint.Y <= SecondPoint.Y Then
                Return YVector.Negate()
            Else
                Return YVector
            End If
        End If
    End Function
    ' This function returns vector from Point1 to Point2
    ' based on what vector is Point1 to Point2
    Private Function GetP1ToP2Vector(ByVal PointDirection As Vector3d) As Vector3d
        ' This is the mirror of GetP2ToP1Vector, with the same reliance on the
        ' FirstPoint/SecondPoint fields and the same tie rule, so the two results are always
        ' opposite.
        If PointDirection.IsParallelTo(XVector) Then
            If FirstPoint.X <= SecondPoint.X Then
                Return XVector
            Else
                Return XVector.Negate()
            End If
        Else
            If FirstPoint.Y <= SecondPoint.Y Then
                Return YVector
            Else
                Return YVector.Negate()
            End If
        End If
    End Function
    ''' <summary>
    ''' Equal X values give +X.
    ''' </summary>
    Private Function GetPointToPointXVector() As Vector3d
        If FirstPoint.X <= SecondPoint.X Then
            Return XVector
        Else
            Return XVector.Negate()
        End If
    End Function
    ''' <summary>
    ''' Equal Y values give +Y.
    ''' </summary>
    Private Function GetPointToPointYVector() As Vector3d
        If FirstPoint.Y <= SecondPoint.Y Then
            Return YVector
        Else
            Return YVector.Negate()
        End If
    End Function

    Private Function CheckIntersection(ByVal L1 As Entity, ByVal L2 As Entity) As Boolean
        Dim intPoints As New Point3dCollection()
        ' ExtendNone restricts the test to the actual geometry of both entities. Any intersection
        ' point, including a mere touch, counts.
        L1.IntersectWith(L2, Intersect.ExtendNone, intPoints, Nothing, Nothing)
        If intPoints.Count > 0 Then
            Return True
        End If
        Return False
    End Function
    Private Function CheckLinesIntersect(ByRef IntPoint As Point3d, ByVal L1 As Line, ByVal L2 As Line) As Boolean
        Dim IntPoints As New Point3dCollection
        L1.IntersectWith(L2, Intersect.ExtendNone, IntPoints, Nothing, Nothing)
        If IntPoints.Count > 0 Then
            ' Only the first intersection found is passed back. When there is none, IntPoint keeps
            ' whatever the caller passed in.
            IntPoint = IntPoints(0)
            Return True
        End If
        Return False
    End Function
    'This Function returns the direction to extend line from pt1 to pt2
    Private Function GetDirectionWrToPoints(ByVal pt1 As Point3d, ByVal pt2 As Point3d) As Vector3d
        ' The axis with the larger span wins, and a tie goes to Y. For example, (0,0) to (5,3)
        ' gives +X, while (0,0) to (3,3) gives +Y.
        If Math.Abs(pt1.X - pt2.X) > Math.Abs(pt1.Y - pt2.Y) Then
            If pt1.X < pt2.X Then
                Return XVector
            Else
                Return XVector.Negate()
            End If
        Else
            If pt1.Y < pt2.Y Then
                Return YVector
            Else
                Return YVector.Negate()
            End If
        End If
    End Function
    Private Function GetDirectionForConLine(ByVal pt1 As Point3d, ByVal pt2 As Point3d, ByVal ConLineDir As Vector3d) As Vector3d
        ' Returns the axis perpendicular to ConLineDir, pointing from pt1 toward pt2. When the
        ' coordinates are equal, the negative axis is returned.
        If ConLineDir.IsParallelTo(XVector) Then
            If pt1.Y < pt2.Y Then
                Return YVector
            Else
                Return YVector.Negate()
            End If
        Else
            If pt1.X < pt2.X Then
                Return XVector
            Else
                Return XVector.Negate()
            End If
        End If
    End Function
    ''' <summary>
    ''' An empty string stands for both "no xdata" and "unreadable xdata". The method is Shared
    ''' because it uses no instance state.
    ''' </summary>
    Private Shared Function GetTerminatorSymbolID(ByVal xDataResBuffer As ResultBuffer) As String
        If xDataResBuffer Is Nothing Then Return String.Empty
        Dim TermSymHandleStr As String = String.Empty
        Try
            Dim b As String = PublicFunctions.GetStrFromBuffer(xDataResBuffer)
            Dim doc As XDocument = XDocument.Parse(b)
            ' The xdata text is parsed as XML and the value of the first SymbolHandle element is
            ' taken. A missing element makes ElementAtOrDefault return Nothing, and reading .Value
            ' then throws.
            TermSymHandleStr = doc.Descendants("SymbolHandle").ElementAtOrDefault(0).Value
        Catch ex As Exception

        End Try
        ' Any exception from extracting or parsing the buffer is swallowed, so the result falls
        ' back to the empty string.
        Return TermSymHandleStr
    End Function
    Private Sub StartMonitoring(ByVal isManual As Boolean) ' Setup the system variables
        ' GRIDUNIT stays a zero Point2d unless snap mode is on when monitoring begins.
        GRIDUNIT = New Point2d()
        If Core.Application.GetSystemVariable("SNAPMODE") = 1 Then GRIDUNIT = Core.Application.GetSystemVariable("GRIDUNIT")
        ORTHOMODE = Core.Application.GetSystemVariable("ORTHOMODE")
        AutoSnapMODE = Core.Application.GetSystemVariable("AUTOSNAP")
        osModeVal = Core.Application.GetSystemVariable("OSMODE")
        APBOXMODE = Core.Application.GetSystemVariable("APBOX")
        ' The user's values are captured above before any of them are overwritten here.
        Core.Application.SetSystemVariable("OSMODE", 32)
        Core.Application.SetSystemVariable("APBOX", 0)
        ' Manual picking forces ortho on. Otherwise ortho is turned off and AUTOSNAP is changed as
        ' well, but every variable is still restored by StopMonitoring.
        If isManual Then
            Core.Application.SetSystemVariable("ORTHOMODE", 1)
        Else
            Core.Application.SetSystemVariable("ORTHOMODE", 0)
            Core.Application.SetSystemVariable("AUTOSNAP", 4)
        End If


        ' Each call adds another subscription, so a second call without StopMonitoring in between
        ' would make ConPointMonitor run twice per cursor move.
        AddHandler acDocument.Editor.PointMonitor, New PointMonitorEventHandler(AddressOf ConPointMonitor)
    End Sub
    Private Sub StopMonitoring() 'Restore the system variables
        ' RemoveHandler matches on the same method and instance, so building a new delegate here
        ' still detaches the one added in StartMonitoring.
        RemoveHandler acDocument.Editor.PointMonitor, New PointMonitorEventHandler(AddressOf ConPointMonitor)

        Core.Application.SetSystemVariable("OSMODE", osModeVal)
        Core.Application.SetSystemVariable("ORTHOMODE", ORTHOMODE)
        Core.Application.SetSystemVariable("AUTOSNAP", AutoSnapMODE)
        Core.Application.SetSystemVariable("APBOX", APBOXMODE)
    End Sub

    ''' <summary>
    ''' Offers snap points only on the first and last symbols of a stack. Ports lying within
    ''' 0.3/Consta of the adjacent stacked symbol's facing extent are skipped. Options 1 and 2
    ''' compare Y values, and options 3 and 4 compare X values. Any other option draws nothing, and
    ''' middle symbols contribute no points. At least two ids are needed. With exactly two, the
    ''' second-to-last and last entries are simply the first and second symbols.
    ''' </summary>
    Private Sub DrawSnapPointsForStacked(ByVal stackoption As Integer, ByVal acTrans As Transaction, ByVal e As PointMonitorEventArgs, ByVal symbolidcoll As ObjectIdCollection, ByVal oSym As HyDrawCAD_InsertSymbol.SymbolProperty)
        Dim subentPoints As Point3dCollection
        Dim OID, OID1, OID2, OID3 As ObjectId
        Dim spt, bpt, tpt As Point3d
        If stackoption = 1 Then
            OID = symbolidcoll(0)
            Dim BR, BR1 As BlockReference
            BR = acTrans.GetObject(OID, OpenMode.ForRead)
            spt = BR.GeometryExtentsBestFit.MinPoint
            bpt = BR.GeometryExtentsBestFit.MaxPoint
            subentPoints = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, BR)
            OID1 = symbolidcoll(1)
            BR1 = acTrans.GetObject(OID1, OpenMode.ForRead)
            ' For option 1, ports of the first symbol are checked against the top edge of the
            ' second symbol.
            tpt = BR1.GeometryExtentsBestFit.MaxPoint
            Dim pt1 As New Point3d
            For Each pt1 In subentPoints
                ' For example, with Consta = 1 the tolerance is 0.3, so a port at Y = 10.1 against
                ' an edge at Y = 10 is skipped. A port at Y = 11 is passed to
                ' DrawSnapPointIfNotConnected.
                If Not Math.Abs(pt1.Y - tpt.Y) < (0.3 / Consta) Then DrawSnapPointIfNotConnected(pt1, e)
            Next
            OID2 = symbolidcoll(symbolidcoll.Count - 2)
            BR = acTrans.GetObject(OID2, OpenMode.ForRead)
            ' The last symbol's ports are checked against the bottom edge of the second-to-last
            ' symbol.
            tpt = BR.GeometryExtentsBestFit.MinPoint
            OID3 = symbolidcoll(symbolidcoll.Count - 1)
            Dim BR2 As BlockReference = acTrans.GetObject(OID3, OpenMode.ForRead)
            subentPoints = New Point3dCollection
            subentPoints = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, BR2)
            Dim pt As New Point3d
            For Each pt In subentPoints
                If Not Math.Abs(pt.Y - tpt.Y) < (0.3 / Consta) Then DrawSnapPointIfNotConnected(pt, e)
            Next
        ElseIf stackoption = 2 Then
            OID = symbolidcoll(0)
            Dim BR, BR1 As BlockReference
            BR = acTrans.GetObject(OID, OpenMode.ForRead)
            spt = BR.GeometryExtentsBestFit.MinPoint
            bpt = BR.GeometryExtentsBestFit.MaxPoint
            subentPoints = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, BR)
            OID1 = symbolidcoll(1)
            BR1 = acTrans.GetObject(OID1, OpenMode.ForRead)
            ' Option 2 reverses option 1: the first symbol is checked against the second symbol's
            ' bottom edge, and the last against the second-to-last's top edge.
            bpt = BR1.GeometryExtentsBestFit.MinPoint
            Dim pt1 As New Point3d
            For Each pt1 In subentPoints
                If Not Math.Abs(pt1.Y - bpt.Y) < (0.3 / Consta) Then DrawSnapPointIfNotConnected(pt1, e)
            Next
            OID2 = symbolidcoll(symbolidcoll.Count - 2)
            BR = acTrans.GetObject(OID2, OpenMode.ForRead)
            bpt = BR.GeometryExtentsBestFit.MaxPoint
            OID3 = symbolidcoll(symbolidcoll.Count - 1)
            Dim BR2 As BlockReference = acTrans.GetObject(OID3, OpenMode.ForRead)
            subentPoints = New Point3dCollection
            subentPoints = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, BR2)
            Dim pt As New Point3d
            For Each pt In subentPoints
                If Not Math.Abs(pt.Y - bpt.Y) < (0.3 / Consta) Then DrawSnapPointIfNotConnected(pt, e)
            Next
        ElseIf stackoption = 3 Then
            OID = symbolidcoll(0)
            Dim BR, BR1 As BlockReference
            BR = acTrans.GetObject(OID, OpenMode.ForRead)
            spt = BR.GeometryExtentsBestFit.MinPoint
            bpt = BR.GeometryExtentsBestFit.MaxPoint
            subentPoints = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, BR)
            OID1 = symbolidcoll(1)
            BR1 = acTrans.GetObject(OID1, OpenMode.ForRead)
            ' Option 3 uses X instead of Y: the first symbol is checked against the second
            ' symbol's right edge, and the last against the second-to-last's left edge.
            tpt = BR1.GeometryExtentsBestFit.MaxPoint
            Dim pt1 As New Point3d
            For Each pt1 In subentPoints
                If Not Math.Abs(pt1.X - tpt.X) < (0.3 / Consta) Then DrawSnapPointIfNotConnected(pt1, e)
            Next
            OID2 = symbolidcoll(symbolidcoll.Count - 2)
            BR = acTrans.GetObject(OID2, OpenMode.ForRead)
            tpt = BR.GeometryExtentsBestFit.MinPoint
            OID3 = symbolidcoll(symbolidcoll.Count - 1)
            Dim BR2 As BlockReference = acTrans.GetObject(OID3, OpenMode.ForRead)
            subentPoints = New Point3dCollection
            subentPoints = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, BR2)
            Dim pt As New Point3d
            For Each pt In subentPoints
                If Not Math.Abs(pt.X - tpt.X) < 0.3 / Consta Then DrawSnapPointIfNotConnected(pt, e)
            Next
        ElseIf stackoption = 4 Then
            OID = symbolidcoll(0)
            Dim BR, BR1 As BlockReference
            BR = acTrans.GetObject(OID, OpenMode.ForRead)
            spt = BR.GeometryExtentsBestFit.MinPoint
            bpt = BR.GeometryExtentsBestFit.MaxPoint
            subentPoints = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, BR)
            OID1 = symbolidcoll(1)
            BR1 = acTrans.GetObject(OID1, OpenMode.ForRead)
            ' Option 4 reverses option 3: the first symbol is checked against the second symbol's
            ' left edge, and the last against the second-to-last's right edge.
            bpt = BR1.GeometryExtentsBestFit.MinPoint
            Dim pt1 As New Point3d
            For Each pt1 In subentPoints
                If Not Math.Abs(pt1.X - bpt.X) < 0.3 / Consta Then DrawSnapPointIfNotConnected(pt1, e)
            Next
            OID2 = symbolidcoll(symbolidcoll.Count - 2)
            BR = acTrans.GetObject(OID2, OpenMode.ForRead)
            bpt = BR.GeometryExtentsBestFit.MaxPoint
            OID3 = symbolidcoll(symbolidcoll.Count - 1)
            Dim BR2 As BlockReference = acTrans.GetObject(OID3, OpenMode.ForRead)
            subentPoints = New Point3dCollection
            subentPoints = PublicFunctions.getSubEntitySymbolPortPoints(acTrans, BR2)
            Dim pt As New Point3d
            For Each pt In subentPoints
                ' Here a port exactly 0.3/Consta away is skipped, whereas the other loops draw it.
                If Math.Abs(pt.X - bpt.X) > 0.3 / Consta Then DrawSnapPointIfNotConnected(pt, e)
            Next
        End If
    End Sub

End Class
